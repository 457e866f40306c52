' Registers the production HTTP routes on the given WebApplication: recipes, production units,
' work centres, direct production and planned orders. Each handler first passes one or two
' permission names to PermisosApi.Denegado and, if that gives back anything other than Nothing,
' returns it before touching data; only then does it call the ProduccionPos functions. Every POST
' handler, plus the insumo lookup, wraps its call in Try and turns any exception into a 400
' carrying ErrorResponseDTO; the other GET handlers have no Try. Table results pass through
' DataTableJson.AJson before Results.Ok, and every call that takes a user id gets it from
' Sesion.UsuarioActualID.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL.ProduccionPos

Namespace TELTAREL
Public Module ProduccionEndpoints
    ''' <summary>
    ''' Takes the application being built and adds every route below to it; it keeps no state of its
    ''' own, and the routes exist only once this has been called on the app.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' ──── RECETAS ────

        ' POST /api/produccion/receta — Guardar (crear o actualizar) receta
        app.MapPost("/api/produccion/receta", Function(req As GuardarRecetaRequestDTO)
                                                 ' The permission check sits before Try, so a refusal
                                                 ' is returned as it is and never becomes a 400; a
                                                 ' new handler must keep this check first, or its
                                                 ' work would run for users who lack proRecetas.
                                                 Dim rechazo = PermisosApi.Denegado({"proRecetas"})
                                                 If rechazo IsNot Nothing Then Return rechazo
                                                 Try
                                                     ' The user id comes from the session, not from the
                                                     ' request body, so a client cannot save a recipe
                                                     ' under another user.
                                                     Dim usuarioId = Sesion.UsuarioActualID
                                                     ' No field is checked in this handler; ArticuloId,
                                                     ' CantidadRendimiento, UnidadId, Lineas,
                                                     ' CentrosTrabajo and Notas go to GuardarReceta as
                                                     ' sent, and anything it throws is caught below.
                                                     Dim recetaId = GuardarReceta(req.ArticuloId, req.CantidadRendimiento, req.UnidadId, req.Lineas, req.CentrosTrabajo, req.Notas, usuarioId)
                                                     ' The refusal and the Ok or BadRequest results are all
                                                     ' IResult, so the lambda's return type is IResult.
                                                     Return Results.Ok(New IdResponseDTO With {.Id = recetaId})
                                                 Catch ex As Exception
                                                     ' Any exception type becomes a 400, not only
                                                     ' validation errors, and the body holds only
                                                     ' ex.Message; neither the exception type nor the
                                                     ' stack trace is sent.
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        ' POST /api/produccion/receta/borrar/{articuloId} — Borrar la receta de un artículo
        app.MapPost("/api/produccion/receta/borrar/{articuloId}", Function(articuloId As Integer)
                                                                     Dim rechazo = PermisosApi.Denegado({"proRecetas"})
                                                                     If rechazo IsNot Nothing Then Return rechazo
                                                                     Try
                                                                         ' BorrarReceta's return value is sent unchanged as
                                                                         ' the response body, unlike the save route, which
                                                                         ' wraps an id in IdResponseDTO.
                                                                         Return Results.Ok(ProduccionPos.BorrarReceta(articuloId, Sesion.UsuarioActualID))
                                                                     Catch ex As Exception
                                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                     End Try
                                                                 End Function)

        ' GET /api/produccion/receta/por-articulo/{articuloId} — Obtener receta de un artículo
        app.MapGet("/api/produccion/receta/por-articulo/{articuloId}", Function(articuloId As Integer)
                                                                           Dim rechazo = PermisosApi.Denegado({"proRecetas"})
                                                                           If rechazo IsNot Nothing Then Return rechazo
                                                                           ' ObtenerRecetaPorArticulo yields one DataRow or
                                                                           ' Nothing, but AJson takes a whole DataTable, so the
                                                                           ' row has to be copied into a table of its own.
                                                                           Dim dr = ObtenerRecetaPorArticulo(articuloId)
                                                                           ' If no row comes back, this table with no columns
                                                                           ' and no rows is what gets serialized, so an article
                                                                           ' without a recipe still gets a 200 rather than a
                                                                           ' 404.
                                                                           Dim dt As New Data.DataTable()
                                                                           If dr IsNot Nothing Then
                                                                               ' Clone copies the columns of the row's own table
                                                                               ' but none of its rows, and ImportRow then adds a
                                                                               ' copy of just this row. A DataRow that already
                                                                               ' belongs to one table cannot be added to another
                                                                               ' with Rows.Add. Example: a source table holding 3
                                                                               ' rows gives a new table with the same columns and 1
                                                                               ' row.
                                                                               dt = dr.Table.Clone()
                                                                               dt.ImportRow(dr)
                                                                           End If
                                                                           Return Results.Ok(DataTableJson.AJson(dt))
                                                                       End Function)

        ' GET /api/produccion/receta/{recetaId}/lineas — Líneas de una receta
        app.MapGet("/api/produccion/receta/{recetaId}/lineas", Function(recetaId As Integer)
                                                                    Dim rechazo = PermisosApi.Denegado({"proRecetas"})
                                                                    If rechazo IsNot Nothing Then Return rechazo
                                                                    ' There is no Try here, so an exception from
                                                                    ' ObtenerLineasReceta or AJson leaves the handler
                                                                    ' instead of becoming the ErrorResponseDTO 400 that
                                                                    ' the POST routes return.
                                                                    Return Results.Ok(DataTableJson.AJson(ObtenerLineasReceta(recetaId)))
                                                                End Function)

        ' ──── UNIDADES DE PRODUCCIÓN ────

        ' GET /api/produccion/unidades-insumo/{articuloId} — Unidades de un insumo
        app.MapGet("/api/produccion/unidades-insumo/{articuloId}", Function(articuloId As Integer)
                                                                        Dim rechazo = PermisosApi.Denegado({"proRecetas"})
                                                                        If rechazo IsNot Nothing Then Return rechazo
                                                                        ' This route is gated by proRecetas like the recipe
                                                                        ' routes, and it returns the table
                                                                        ' ObtenerUnidadesDeInsumo gives for the article id
                                                                        ' unchanged.
                                                                        Return Results.Ok(DataTableJson.AJson(ObtenerUnidadesDeInsumo(articuloId)))
                                                                    End Function)

        ' POST /api/produccion/articulo-fabricado/{articuloId} — Marca el artículo como fabricado
        app.MapPost("/api/produccion/articulo-fabricado/{articuloId}", Function(articuloId As Integer)
                                                                            Dim rechazo = PermisosApi.Denegado({"proRecetas"})
                                                                            If rechazo IsNot Nothing Then Return rechazo
                                                                            Try
                                                                                ' MarcarArticuloFabricado returns a Boolean;
                                                                                ' wrapping it in BooleanResponseDTO makes the body
                                                                                ' an object with Valor rather than a bare true or
                                                                                ' false.
                                                                                Return Results.Ok(New BooleanResponseDTO With {.Valor = ProduccionPos.MarcarArticuloFabricado(articuloId)})
                                                                            Catch ex As Exception
                                                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                            End Try
                                                                        End Function)

        ' ──── CENTROS DE TRABAJO ────

        ' GET /api/produccion/centros-trabajo — Catálogo de centros de trabajo
        app.MapGet("/api/produccion/centros-trabajo", Function()
                                                           ' The work centre catalogue routes need
                                                           ' proCentrosTrabajo, whereas the list of one
                                                           ' recipe's work centres further down is gated by
                                                           ' proRecetas.
                                                           Dim rechazo = PermisosApi.Denegado({"proCentrosTrabajo"})
                                                           If rechazo IsNot Nothing Then Return rechazo
                                                           Return Results.Ok(DataTableJson.AJson(ObtenerCentrosTrabajo()))
                                                       End Function)

        ' POST /api/produccion/centro-trabajo/guardar — Crear o actualizar centro de trabajo
        app.MapPost("/api/produccion/centro-trabajo/guardar", Function(req As GuardarCentroTrabajoRequestDTO)
                                                                   Dim rechazo = PermisosApi.Denegado({"proCentrosTrabajo"})
                                                                   If rechazo IsNot Nothing Then Return rechazo
                                                                   Try
                                                                       ' This handler makes no create-or-update choice
                                                                       ' itself; it passes req.Id and the other fields
                                                                       ' along as sent and returns whatever id
                                                                       ' GuardarCentroTrabajo gives back.
                                                                       Dim id = GuardarCentroTrabajo(req.Id, req.Codigo, req.Nombre, req.Tipo, req.CostoHora, req.Descripcion, req.Activo)
                                                                       Return Results.Ok(New IdResponseDTO With {.Id = id})
                                                                   Catch ex As Exception
                                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                   End Try
                                                               End Function)

        ' GET /api/produccion/receta/{recetaId}/centros-trabajo — Centros de trabajo de una receta
        app.MapGet("/api/produccion/receta/{recetaId}/centros-trabajo", Function(recetaId As Integer)
                                                                            Dim rechazo = PermisosApi.Denegado({"proRecetas"})
                                                                            If rechazo IsNot Nothing Then Return rechazo
                                                                            Return Results.Ok(DataTableJson.AJson(ObtenerCentrosTrabajoReceta(recetaId)))
                                                                         End Function)

        ' ──── PRODUCCIÓN DIRECTA ────

        ' POST /api/produccion/explotar-materiales — Explota los materiales de la receta y devuelve los faltantes
        app.MapPost("/api/produccion/explotar-materiales", Function(req As ExplotarMaterialesRequestDTO)
                                                                ' Two permission names go in one array, and how they
                                                                ' combine is left to PermisosApi.Denegado; the same
                                                                ' pair, in the other order, guards the other
                                                                ' direct-production routes.
                                                                Dim rechazo = PermisosApi.Denegado({"proOrdenAlta", "proProducirTactil"})
                                                                If rechazo IsNot Nothing Then Return rechazo
                                                                Try
                                                                    ' The planned quantity and the raw-material
                                                                    ' warehouse come from the request; the result goes
                                                                    ' out as it is, without the DataTableJson.AJson
                                                                    ' conversion that the table routes use.
                                                                    Dim faltantes = ExplotarMateriales(req.ArticuloId, req.CantidadPlaneada, req.AlmacenMateriaPrimaId)
                                                                    Return Results.Ok(faltantes)
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        ' GET /api/produccion/producibles — Artículos producibles
        app.MapGet("/api/produccion/producibles", Function(almacenId As Integer?)
                                                       Dim rechazo = PermisosApi.Denegado({"proProducirTactil", "proOrdenAlta"})
                                                       If rechazo IsNot Nothing Then Return rechazo
                                                       ' almacenId is an optional query value, so when the
                                                       ' query string lacks it, ObtenerProducibles receives
                                                       ' Nothing.
                                                       Return Results.Ok(DataTableJson.AJson(ObtenerProducibles(almacenId)))
                                                   End Function)

        ' GET /api/produccion/insumo — Información de un insumo en un almacén
        app.MapGet("/api/produccion/insumo", Function(articuloId As Integer, almacenId As Integer)
                                                   ' articuloId and almacenId are non-nullable query
                                                   ' values, so a request that leaves either out, or
                                                   ' sends a non-numeric value, is rejected with a 400
                                                   ' by parameter binding before this check is reached.
                                                   Dim rechazo = PermisosApi.Denegado({"proProducirTactil", "proOrdenAlta"})
                                                   If rechazo IsNot Nothing Then Return rechazo
                                                   Try
                                                       ' Unlike the other GET routes, this lookup sits
                                                       ' inside Try, so a failing ObtenerInsumoInfo answers
                                                       ' with a 400 and its message.
                                                       Return Results.Ok(ObtenerInsumoInfo(articuloId, almacenId))
                                                   Catch ex As Exception
                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                   End Try
                                               End Function)

        ' POST /api/produccion/producir — Producir directo
        app.MapPost("/api/produccion/producir", Function(req As ProducirRequestDTO)
                                                      Dim rechazo = PermisosApi.Denegado({"proProducirTactil", "proOrdenAlta"})
                                                      If rechazo IsNot Nothing Then Return rechazo
                                                      Try
                                                          ' Of the nine arguments, only the user comes from
                                                          ' the session; the rest are request fields, with
                                                          ' Consumos, Observaciones and MermaKg forwarded
                                                          ' without inspection. Whatever ProducirDirecto
                                                          ' returns is the whole response body.
                                                          Dim res = ProduccionPos.ProducirDirecto(req.ArticuloId, req.Cantidad, req.SucursalId, req.AlmacenMateriaPrimaId, req.AlmacenProductoTerminadoId, Sesion.UsuarioActualID, req.Consumos, req.Observaciones, req.MermaKg)
                                                          Return Results.Ok(res)
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        ' ──── ÓRDENES DE PRODUCCIÓN (planeadas) ────

        ' POST /api/produccion/orden — Crea una orden de producción planeada
        app.MapPost("/api/produccion/orden", Function(req As CrearOrdenRequestDTO)
                                                  ' Creating an order needs proOrdenAlta alone, while
                                                  ' finishing and cancelling one, below, are gated by
                                                  ' proOrdenConsulta.
                                                  Dim rechazo = PermisosApi.Denegado({"proOrdenAlta"})
                                                  If rechazo IsNot Nothing Then Return rechazo
                                                  Try
                                                      Dim usuarioId = Sesion.UsuarioActualID
                                                      ' The id returned by CrearOrden is the only data
                                                      ' sent back, wrapped in IdResponseDTO as on the
                                                      ' recipe save route.
                                                      Dim ordenId = ProduccionPos.CrearOrden(req.ArticuloId, req.CantidadPlaneada, req.SucursalId, req.AlmacenMateriaPrimaId, req.AlmacenProductoTerminadoId, usuarioId, req.Observaciones)
                                                      Return Results.Ok(New IdResponseDTO With {.Id = ordenId})
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        ' POST /api/produccion/orden/terminar — Termina una orden de producción
        app.MapPost("/api/produccion/orden/terminar", Function(req As OrdenAccionRequestDTO)
                                                           Dim rechazo = PermisosApi.Denegado({"proOrdenConsulta"})
                                                           If rechazo IsNot Nothing Then Return rechazo
                                                           Try
                                                               Dim usuarioId = Sesion.UsuarioActualID
                                                               ' The third and fourth arguments are always Nothing
                                                               ' and False from this route; only the order id and
                                                               ' the session user vary between calls.
                                                               ProduccionPos.TerminarOrden(req.OrdenId, usuarioId, Nothing, False)
                                                               ' Success answers 200 with no body, so clients get
                                                               ' nothing back to read; a failure in TerminarOrden
                                                               ' reaches the Catch instead.
                                                               Return Results.Ok()
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        ' POST /api/produccion/orden/cancelar — Cancela una orden de producción
        app.MapPost("/api/produccion/orden/cancelar", Function(req As OrdenAccionRequestDTO)
                                                           Dim rechazo = PermisosApi.Denegado({"proOrdenConsulta"})
                                                           If rechazo IsNot Nothing Then Return rechazo
                                                           Try
                                                               Dim usuarioId = Sesion.UsuarioActualID
                                                               ' req.Motivo is passed on as given; nothing here
                                                               ' checks it for Nothing or an empty value.
                                                               ProduccionPos.CancelarOrden(req.OrdenId, usuarioId, req.Motivo)
                                                               Return Results.Ok()
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        ' GET /api/produccion/ordenes — Órdenes por sucursal, estatus y rango de fechas
        app.MapGet("/api/produccion/ordenes", Function(sucursalId As Integer?, estatus As String, desde As DateTime, hasta As DateTime)
                                                   Dim rechazo = PermisosApi.Denegado({"proOrdenConsulta"})
                                                   If rechazo IsNot Nothing Then Return rechazo
                                                   ' sucursalId is an optional query value and may
                                                   ' reach ObtenerOrdenes as Nothing, while desde and
                                                   ' hasta are required DateTime values, so leaving
                                                   ' either one out makes binding answer with a 400
                                                   ' before this runs.
                                                   Dim dt = ObtenerOrdenes(sucursalId, estatus, desde, hasta)
                                                   Return Results.Ok(DataTableJson.AJson(dt))
                                               End Function)

        ' GET /api/produccion/orden/{ordenId}/detalle — Detalle de una orden
        app.MapGet("/api/produccion/orden/{ordenId}/detalle", Function(ordenId As Integer)
                                                                   Dim rechazo = PermisosApi.Denegado({"proOrdenConsulta"})
                                                                   If rechazo IsNot Nothing Then Return rechazo
                                                                   ' ordenId comes from the route, and the detail table
                                                                   ' is serialized whole; as on the other table routes,
                                                                   ' an exception here is not caught.
                                                                   Return Results.Ok(DataTableJson.AJson(ObtenerDetalleOrden(ordenId)))
                                                               End Function)

    End Sub
End Module
End Namespace
