' Registers minimal-API HTTP endpoints for generic catalog deletion and deactivation, admin
' password restore from the local panel, price-change and below-cost evaluation, authorization
' keys, and the warehouse, branch and item-line catalogs. Each handler runs in the same order:
' check permission, validate input, call a business routine, and wrap the result as JSON.
' Permission failures return early. Exceptions from most business calls become a 400 carrying the
' exception message. For the two generic catalog routes, the requested table name must pass both
' the permission map and the whitelist before it reaches the data layer.
Imports System.Net
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Holds no mutable state beyond two read-only lookup tables, so the handlers only share the
''' session and connection helpers they call.
''' </summary>
Public Module CatalogosAutorizacionesEndpoints
    ''' <summary>
    ''' Whitelist of table names the generic catalog routes may touch, compared case-insensitively,
    ''' so "CAT_ZONAS" is accepted as "cat_zonas". The table name is used after this check, so only
    ''' listed names ever reach the data layer.
    ''' </summary>
    Private ReadOnly TablasPermitidas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "cat_almacenes", "cat_articulos", "log_choferes", "pro_centros_trabajo",
        "cat_clientes", "cat_conceptos_gasto", "cat_lineas_articulo", "cat_proveedores",
        "tes_repositorios_financieros", "sis_usuarios", "log_vehiculos", "cat_grupos_articulo",
        "cat_marcas", "cat_unidades_medida", "sis_monedas", "cat_impuestos", "cat_formas_pago",
        "cat_grupos_clientes", "cat_zonas", "cat_listas_precios", "cat_vendedores", "cat_grupos_proveedores",
        "log_puntos_revision", "sis_modulos", "log_talleres_externos"}

    ''' <summary>
    ''' Maps each whitelisted table to the permission names passed to PermisosApi.Denegado. The keys
    ''' must stay in step with TablasPermitidas: a table missing here is refused with 403 before the
    ''' whitelist is consulted, and a table missing from the whitelist is refused with 400 after
    ''' passing this map.
    ''' </summary>
    Private ReadOnly PermisoPorTabla As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"cat_almacenes", {"posAlmacenes"}},
        {"cat_articulos", {"posArticulos", "posCatalogoGeneral"}},
        {"log_choferes", {"logChoferes"}},
        {"pro_centros_trabajo", {"proCentrosTrabajo"}},
        {"cat_clientes", {"posClientes", "posCatalogoClientes"}},
        {"cat_conceptos_gasto", {"gtoConceptos"}},
        {"cat_lineas_articulo", {"posLineas"}},
        {"cat_proveedores", {"posProveedores", "posCatalogoProveedores"}},
        {"tes_repositorios_financieros", {"tesRepositorios"}},
        {"sis_usuarios", {"frmUsuarios"}},
        {"log_vehiculos", {"logVehiculos"}},
        {"cat_grupos_articulo", {"posGruposArticulos"}},
        {"cat_marcas", {"posMarcas"}},
        {"cat_unidades_medida", {"posUnidades"}},
        {"sis_monedas", {"posMonedas"}},
        {"cat_impuestos", {"posImpuestos"}},
        {"cat_formas_pago", {"posFormasPago"}},
        {"cat_grupos_clientes", {"posGruposClientes"}},
        {"cat_zonas", {"posZonas"}},
        {"cat_listas_precios", {"posListasPrecios"}},
        {"cat_vendedores", {"posVendedores"}},
        {"cat_grupos_proveedores", {"posGruposProveedores"}},
        {"log_puntos_revision", {"logPuntosRevision"}},
        {"sis_modulos", {"sisModulos"}},
        {"log_talleres_externos", {"logTalleresExternos"}}}

    ''' <summary>
    ''' Returns Nothing when the caller may administer the table, otherwise a ready-to-return
    ''' 403-style result.
    ''' </summary>
    Private Function DenegadoPorTabla(tabla As String) As IResult
        Dim permisos As String() = Nothing
        ' A null table is turned into an empty string so TryGetValue never receives Nothing. An
        ' empty or unknown name then falls into the fixed 403 branch.
        If Not PermisoPorTabla.TryGetValue(If(tabla, ""), permisos) Then
            Return Results.Json(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para administrar este catalogo."}, statusCode:=403)
        End If
        Return PermisosApi.Denegado(permisos)
    End Function

    ''' <summary>
    ''' Registers every route on the given application. Each lambda reads the session and opens its
    ''' own resources per request.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        app.MapPost("/api/catalogos/eliminar-o-baja", Function(req As EliminarOBajaRequestDTO) As IResult
                ' req?.Tabla tolerates a null body: Nothing becomes "", which gets 403 here. That
                ' is why the later uses of req.Tabla cannot hit a null request.
                Dim den = DenegadoPorTabla(req?.Tabla)
                If den IsNot Nothing Then Return den
                If Not TablasPermitidas.Contains(req.Tabla) Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Tabla no permitida: " & req.Tabla})
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        ' Only whether FiltroEmpresa is empty matters. When it has any value, the
                        ' company restriction is the session's own fragment for column empresa_id,
                        ' not text from the request. The connection is opened here and disposed by
                        ' Using, even on exceptions.
                        Dim ok = CatalogosPos.EliminarOBaja(cn, req.Tabla, req.Id, If(String.IsNullOrEmpty(req.FiltroEmpresa), "", Sesion.FragmentoFiltroEmpresa("empresa_id", False)))
                        Return Results.Ok(New BooleanResponseDTO With {.Valor = ok})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/catalogos/desactivar-lote", Function(req As DesactivarLoteRequestDTO) As IResult
                Dim den = DenegadoPorTabla(req?.Tabla)
                If den IsNot Nothing Then Return den
                If Not TablasPermitidas.Contains(req.Tabla) Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Tabla no permitida: " & req.Tabla})
                ' A missing or empty id list succeeds with 200 and no database work, so clients
                ' can send empty selections without error.
                If req.Ids Is Nothing OrElse req.Ids.Count = 0 Then Return Results.Ok()
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        ' Uses the same session-derived company filter rule as eliminar-o-baja.
                        CatalogosPos.DesactivarLote(cn, req.Tabla, req.Ids, If(String.IsNullOrEmpty(req.FiltroEmpresa), "", Sesion.FragmentoFiltroEmpresa("empresa_id", False)))
                        Return Results.Ok()
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Restaurar la clave del admin. Lo invoca SOLO el Panel de este
        ' servidor: una peticion con la cabecera X-TELTAREL-Panel valida y
        ' origen en loopback.
        app.MapPost("/api/panel/restaurar-clave-admin", Function(context As HttpContext) As IResult
                ' A missing header yields an empty string, which the check below rejects.
                Dim llave As String = context.Request.Headers("X-TELTAREL-Panel").ToString()
                Dim ipRemota = context.Connection.RemoteIpAddress
                ' All three gates must pass: the header is present, the remote address is
                ' loopback, and the key is accepted by LlavePanel.Coincide. A request from another
                ' host is refused even with a correct key.
                If llave = "" OrElse ipRemota Is Nothing OrElse Not IPAddress.IsLoopback(ipRemota) OrElse Not LlavePanel.Coincide(llave) Then
                    Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Solo el Panel de este servidor puede restaurar la clave del admin."}, statusCode:=403)
                End If
                Try
                    ' Takes no input from the request; the restore logic lives entirely in
                    ' ClaveAdminPos.
                    ClaveAdminPos.Restaurar()
                    Return Results.Ok(New With {.restaurada = True})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/autorizacion-cambio-precio/evaluar", Function(req As EvaluarPreciosRequestDTO) As IResult
                ' Passes the request rows straight to the evaluator and returns its result as
                ' JSON, without a permission check.
                Return Results.Ok(AutorizacionCambiosPrecioPos.EvaluarRenglones(req.Renglones))
            End Function)

        app.MapPost("/api/ventas/bajo-costo/evaluar", Function(req As EvaluarBajoCostoRequestDTO) As IResult
                ' Several sale and invoice document permissions are listed here. How they combine
                ' is decided by PermisosApi.Denegado.
                Dim denegado As IResult = PermisosApi.Denegado("posVenta", "posDocCotizacion", "posDocRemision", "posVentaContado", "posVentaCredito", "posDocPedido", "fisFacturaDirecta", "fisFacturaReferenciada")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Results.Ok(VentaBajoCostoPos.Evaluar(req.SucursalId, req.Renglones, req.ClienteId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/claves-autorizacion/generar", Function(req As GenerarClaveRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("autorizaSupervisor")
                If denegado IsNot Nothing Then Return denegado
                ' For a session whose IpActual is "central", the key is generated for the
                ' logged-in user, and the UsuarioId in the body is ignored.
                If Sesion.Actual IsNot Nothing AndAlso Sesion.Actual.IpActual = "central" Then
                    Return Results.Ok(New ClaveGeneradaDTO With {.Clave = ClavesAutorizacionPos.GenerarClave(Sesion.UsuarioActualID)})
                End If
                ' Elsewhere the body's UsuarioId must match the session user. A null body is
                ' checked as user 0.
                Dim denegadoUsuario As IResult = PermisosApi.UsuarioNoCoincide(If(req Is Nothing, 0, req.UsuarioId))
                If denegadoUsuario IsNot Nothing Then Return denegadoUsuario
                Return Results.Ok(New ClaveGeneradaDTO With {.Clave = ClavesAutorizacionPos.GenerarClave(req.UsuarioId)})
            End Function)

        app.MapGet("/api/claves-autorizacion/vigente/{usuarioId}", Function(usuarioId As Integer) As IResult
                ' The id in the route must equal the session's user id. A session with id 0 is
                ' refused even if the route also says 0.
                If Sesion.UsuarioActualID = 0 OrElse usuarioId <> Sesion.UsuarioActualID Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                End If
                ' A missing permission is answered with 400, not the 403 used by the other routes.
                If Not Sesion.TienePermiso("autorizaSupervisor") Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para generar claves de autorizacion."})
                End If
                Dim r = ClavesAutorizacionPos.ObtenerClaveVigente(usuarioId)
                ' ObtenerClaveVigente returns a nullable pair of key and generation date; no
                ' current key gives 404.
                If Not r.HasValue Then Return Results.NotFound()
                Return Results.Ok(New ClaveVigenteDTO With {.Clave = r.Value.Item1, .FechaGeneracion = r.Value.Item2})
            End Function)

        ' Rate-limit contra fuerza bruta de la clave de autorizacion.
        app.MapGet("/api/claves-autorizacion/validar/{clave}", Function(clave As String, operacion As String, entidad As String, entidadId As String) As IResult
                ' operacion, entidad and entidadId are bound from the query string. Validation is
                ' tied to the session user, and a Nothing result means the key is not accepted, so
                ' the client gets 404. The "auth" rate-limiting policy throttles repeated guesses.
                Dim r = ClavesAutorizacionPos.ValidarClave(clave, Sesion.UsuarioActualID, operacion, entidad, entidadId)
                If r Is Nothing Then Return Results.NotFound()
                Return Results.Ok(r)
            End Function).RequireRateLimiting("auth")

        ' filtroSucursalId is a non-nullable Integer bound from the query, so the framework
        ' rejects requests that omit it. The DataTable result is converted to JSON by
        ' DataTableJson.AJson.
        app.MapGet("/api/almacenes/catalogo", Function(filtroSucursalId As Integer, filtroNombre As String) As IResult
                Return Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerAlmacenesCatalogo(filtroSucursalId, filtroNombre)))
            End Function)

        app.MapGet("/api/almacenes/{id}/detalle", Function(id As Integer) As IResult
                Return Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerAlmacenDetalle(id)))
            End Function)

        app.MapPost("/api/almacenes/guardar", Function(req As GuardarAlmacenRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posAlmacenes")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Returns the id the save routine reports, which for a new warehouse is the id
                    ' it was given.
                    Dim nuevo = CatalogosPos.GuardarAlmacen(req.Id, req.SucursalId, req.Codigo, req.Nombre, req.Tipo, req.ResponsableUsuarioId, req.Activo, req.Orden)
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevo})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/sucursales/catalogo", Function() As IResult
                Return Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerSucursalesCatalogo()))
            End Function)

        app.MapPost("/api/sucursales/guardar", Function(req As GuardarSucursalRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("crudSucursales")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' All branch settings, including rounding, allowed shortfall and
                    ' return-voucher days, go to one save call. Validation errors surface as its
                    ' exception message.
                    Dim nuevo = CatalogosPos.GuardarSucursal(req.Id, req.Nombre, req.Domicilio, req.Telefono, req.Activo, req.CodigoPostal, req.PosOcultarSinExistencia, req.BloquearVentaBajoCosto, req.RedondearTotal, req.RedondeoPaso, req.FaltantePermitido, req.FaltantePermitidoActivo, req.ValeDevolucionDias)
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevo})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/lineas-articulo/orden-personalizado", Function() As IResult
                ' Reports whether item lines carry a custom order, wrapped as a boolean response.
                Return Results.Ok(New BooleanResponseDTO With {.Valor = CatalogosPos.HayOrdenPersonalizadoDeLineas()})
            End Function)

        app.MapGet("/api/lineas-articulo/catalogo", Function() As IResult
                Return Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerLineasArticuloCatalogo()))
            End Function)

        ' Returns the stored image content for the line as the Contenido field.
        app.MapGet("/api/lineas-articulo/{id}/imagen", Function(id As Integer) As IResult
                Return Results.Ok(New ImagenResponseDTO With {.Contenido = CatalogosPos.ObtenerImagenLineaArticulo(id)})
            End Function)

        app.MapPost("/api/lineas-articulo/guardar", Function(req As GuardarLineaArticuloRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posLineas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim nuevoId = CatalogosPos.GuardarLineaArticulo(req.Id, req.Codigo, req.Descripcion, req.Activo, req.ImpuestoId, req.Impuesto2Id, req.ImpuestosPorArticulo, req.Ambitos, req.Orden)
                    Return Results.Ok(New IdResponseDTO With {.Id = nuevoId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Both flags come from the query string as nullable values, so their absence can be
        ' detected instead of silently becoming False.
        app.MapPost("/api/lineas-articulo/{id}/mover", Function(id As Integer, arriba As Boolean?, soloPos As Boolean?) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posLineas", "posAcomodarMatriz")
                If denegado IsNot Nothing Then Return denegado
                ' The direction is required. Without it no reorder is attempted and the caller
                ' gets an explicit 400.
                If Not arriba.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta arriba."})
                Try
                    ' A missing soloPos defaults to False through GetValueOrDefault, so only the
                    ' direction is mandatory.
                    CatalogosPos.MoverLineaArticuloEnOrden(id, arriba.Value, soloPos.GetValueOrDefault)
                    Return Results.Ok(New BooleanResponseDTO With {.Valor = True})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
