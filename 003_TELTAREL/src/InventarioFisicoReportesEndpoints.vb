' Registers the HTTP API on an ASP.NET Core WebApplication for physical inventory counts and their
' tags, counters and counting helpers, article presentations, pre-inventories, count cycles and
' inventory reports. Each handler is a thin adapter. It binds route, query or JSON body values,
' fills defaults for optional ones, calls one static method on InventarioFisicoPos,
' PresentacionesPos, PreinventariosPos or a report module, and wraps the result as JSON. Every
' POST handler first checks PermisosApi.Denegado, then turns any exception into a 400 carrying its
' message. The acting user is read from Sesion.UsuarioActualID, never from the request body.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Holds no state of its own. All work happens in Mapear, which only attaches route handlers to the
''' application it is given.
''' </summary>
Public Module InventarioFisicoReportesEndpoints

    ''' <summary>
    ''' Call once on the WebApplication during startup, before it serves requests. Endpoint routing
    ''' chooses a handler by template precedence, not by the order of these MapGet/MapPost calls, so
    ''' moving blocks around does not change which handler answers. Calling it twice would register
    ''' each template twice and make matching requests ambiguous.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        ' Starts a physical inventory. The permission check sits before the Try, so a denial is
        ' returned exactly as PermisosApi produced it and is never rewrapped as a 400.
        app.MapPost("/api/inventario-fisico", Function(req As IniciarInventarioFisicoRequestDTO) As IResult
                                                   ' PermisosApi.Denegado returns Nothing when the
                                                   ' request may proceed. Otherwise it returns an
                                                   ' IResult that is sent back as it stands, and the
                                                   ' backend call is never made.
                                                   Dim denegado = PermisosApi.Denegado("invInventarioFisico")
                                                   If denegado IsNot Nothing Then
                                                       Return denegado
                                                   End If
                                                   Try
                                                       ' Defaults are applied before the call. A blank or
                                                       ' whitespace Tipo becomes "TOTAL" and a blank
                                                       ' Politica becomes "CONTEOS_COINCIDEN". A
                                                       ' ConteosRequeridos of zero or less becomes 2, so 0
                                                       ' or -1 sends 2 while 3 sends 3. LineaIds,
                                                       ' Clasificaciones, ArticuloIds and
                                                       ' BloqueaMovimientos pass through untouched, null
                                                       ' included. Arguments are positional, so reordering
                                                       ' them would silently swap meanings.
                                                       Dim id = InventarioFisicoPos.IniciarInventarioFisico(req.AlmacenId, req.SucursalId, Sesion.UsuarioActualID, req.Observaciones, If(String.IsNullOrWhiteSpace(req.Tipo), "TOTAL", req.Tipo), If(req.ConteosRequeridos <= 0, 2, req.ConteosRequeridos), req.LineaIds, req.Clasificaciones, If(String.IsNullOrWhiteSpace(req.Politica), "CONTEOS_COINCIDEN", req.Politica), req.ArticuloIds, req.BloqueaMovimientos)
                                                       ' The new inventory id goes back inside
                                                       ' DocumentoIdResponseDTO, the same envelope the
                                                       ' other creating endpoints use.
                                                       Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                   Catch ex As Exception
                                                       ' Any exception from the call becomes a 400 whose
                                                       ' body holds only ex.Message. The exception type and
                                                       ' stack trace are not included in the response.
                                                       Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                   End Try
                                               End Function)

        ' Adds a tag outside the generated set for one article in an existing inventory. Only
        ' invInventarioFisico is checked here, not the counting key.
        app.MapPost("/api/inventario-fisico/marbete/manual", Function(req As AgregarMarbeteManualRequestDTO) As IResult
                                                                  Dim denegado = PermisosApi.Denegado("invInventarioFisico")
                                                                  If denegado IsNot Nothing Then
                                                                      Return denegado
                                                                  End If
                                                                  Try
                                                                      ' The tag id is typed Long and sent back as
                                                                      ' DocumentoId.
                                                                      Dim id As Long = InventarioFisicoPos.AgregarMarbeteManual(req.InventarioFisicoId, req.ArticuloId)
                                                                      Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        app.MapPost("/api/inventario-fisico/marbete/capturar", Function(req As CapturarMarbeteRequestDTO) As IResult
                                                                    ' Capture and count both pass the counting key and
                                                                    ' the general inventory key; PermisosApi.Denegado
                                                                    ' decides how the two keys combine.
                                                                    Dim denegado = PermisosApi.Denegado("invFisicoConteo", "invInventarioFisico")
                                                                    If denegado IsNot Nothing Then
                                                                        Return denegado
                                                                    End If
                                                                    Try
                                                                        ' CapturarMarbete records CantidadContada against
                                                                        ' the session user and returns nothing, so success
                                                                        ' is an empty 200.
                                                                        InventarioFisicoPos.CapturarMarbete(req.MarbeteId, req.CantidadContada, Sesion.UsuarioActualID)
                                                                        Return Results.Ok()
                                                                    Catch ex As Exception
                                                                        Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                    End Try
                                                                End Function)

        ' Registers one count of a tag. The reply carries the status string that RegistrarConteo
        ' returns, wrapped in EstatusConteoResponseDTO.
        app.MapPost("/api/inventario-fisico/marbete/conteo", Function(req As RegistrarConteoRequestDTO) As IResult
                                                                  Dim denegado = PermisosApi.Denegado("invFisicoConteo", "invInventarioFisico")
                                                                  If denegado IsNot Nothing Then
                                                                      Return denegado
                                                                  End If
                                                                  Try
                                                                      ' ContadorId is normalized first. If(req.ContadorId,
                                                                      ' 0) turns a missing value into 0, and only a value
                                                                      ' above 0 is passed on. Null, 0 and negatives all
                                                                      ' become Nothing: 5 sends 5, while 0 sends no
                                                                      ' counter id. The explicit CType(Nothing, Integer?)
                                                                      ' keeps both branches Integer?, so VB does not
                                                                      ' convert Nothing to 0.
                                                                      Dim estatus As String = InventarioFisicoPos.RegistrarConteo(req.MarbeteId, req.Cantidad, Sesion.UsuarioActualID, If(If(req.ContadorId, 0) > 0, req.ContadorId, CType(Nothing, Integer?)), req.Observaciones, req.Ubicacion, req.OtraUbicacion, req.CapturadoEnPeso)
                                                                      Return Results.Ok(New EstatusConteoResponseDTO() With {.Estatus = estatus})
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        ' Resolving a tag needs its own key, invFisicoResolver, separate from counting and from
        ' starting inventories.
        app.MapPost("/api/inventario-fisico/marbete/resolver", Function(req As ResolverMarbeteRequestDTO) As IResult
                                                                    Dim denegado = PermisosApi.Denegado("invFisicoResolver")
                                                                    If denegado IsNot Nothing Then
                                                                        Return denegado
                                                                    End If
                                                                    Try
                                                                        ' CantidadFinal and Motivo go to ResolverMarbete
                                                                        ' together with the session user. Success is an
                                                                        ' empty 200.
                                                                        InventarioFisicoPos.ResolverMarbete(req.MarbeteId, req.CantidadFinal, Sesion.UsuarioActualID, req.Motivo)
                                                                        Return Results.Ok()
                                                                    Catch ex As Exception
                                                                        Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                    End Try
                                                                End Function)

        ' This read and most of the others below have no permission check and no Try. An exception
        ' from the query escapes to the host's exception handling instead of becoming the 400 the
        ' POST handlers return. A non-numeric marbeteId segment fails Long binding and is rejected
        ' before the handler runs.
        app.MapGet("/api/inventario-fisico/marbete/{marbeteId}/conteos", Function(marbeteId As Long) As IResult
                                                                             Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerConteosMarbete(marbeteId)))
                                                                         End Function)

        ' Lists discrepancies for a whole inventory. As with the other table reads, the result is
        ' passed through DataTableJson.AJson before serialization.
        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/discrepancias", Function(inventarioFisicoId As Long) As IResult
                                                                                    Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerDiscrepancias(inventarioFisicoId)))
                                                                                End Function)

        ' Looks up a tag by its number within one inventory. Both route values must parse, as Long
        ' and as Integer, or the request is rejected at binding.
        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/marbete-conteo/{numeroMarbete}", Function(inventarioFisicoId As Long, numeroMarbete As Integer) As IResult
                                                                                                      Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerMarbeteParaConteo(inventarioFisicoId, numeroMarbete)))
                                                                                                 End Function)

        ' codigo comes from the query string. Unlike its neighbouring reads, this lookup is
        ' wrapped in Try, so a failing code lookup returns a 400 with the exception message.
        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/por-codigo", Function(inventarioFisicoId As Long, codigo As String) As IResult
                                                                                 Try
                                                                                     Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerMarbetePorCodigo(inventarioFisicoId, codigo)))
                                                                                 Catch ex As Exception
                                                                                     Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                                 End Try
                                                                             End Function)

        ' Selects tags for label printing. Absent query values are replaced before the call: desde
        ' and hasta become 0, and soloPendientes and soloRecuento become False. A bare request
        ' therefore passes (id, 0, 0, False, False).
        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/etiquetas", Function(inventarioFisicoId As Long, desde As Integer?, hasta As Integer?, soloPendientes As Boolean?, soloRecuento As Boolean?) As IResult
                                                                                Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerMarbetesParaEtiquetas(inventarioFisicoId, If(desde, 0), If(hasta, 0), If(soloPendientes, False), If(soloRecuento, False))))
                                                                            End Function)

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/recuento", Function(inventarioFisicoId As Long) As IResult
                                                                               Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerParaRecuento(inventarioFisicoId)))
                                                                           End Function)

        ' The literal route /abiertos does not collide with the {inventarioFisicoId} templates.
        ' Each of those has a further segment after the id.
        app.MapGet("/api/inventario-fisico/abiertos", Function() As IResult
                                                          Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerInventariosAbiertos()))
                                                      End Function)

        ' Returns per-counter productivity for one inventory. No permission key is checked here,
        ' unlike the counter report under /api/reportes-inventario-fisico/contadores.
        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/productividad", Function(inventarioFisicoId As Long) As IResult
                                                                                    Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerProductividadContadores(inventarioFisicoId)))
                                                                                End Function)

        ' When absent, soloActivos defaults to True, so a plain GET passes True. Sending
        ' soloActivos=false passes False. An absent almacenId is passed as Nothing.
        app.MapGet("/api/inventario-fisico/contadores", Function(soloActivos As Boolean?, almacenId As Integer?) As IResult
                                                            Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerContadores(If(soloActivos, True), almacenId)))
                                                        End Function)

        app.MapGet("/api/inventario-fisico/contadores/{contadorId}/almacenes", Function(contadorId As Integer) As IResult
                                                                                   ' Each warehouse id from ObtenerAlmacenesContador is
                                                                                   ' converted with CLng into a new list before it goes
                                                                                   ' into IdsResponseDTO.Ids. The close endpoint also
                                                                                   ' returns ids through Ids.
                                                                                   Return Results.Ok(New IdsResponseDTO() With {.Ids = InventarioFisicoPos.ObtenerAlmacenesContador(contadorId).Select(Function(i) CLng(i)).ToList()})
                                                                               End Function)

        ' Creates a counter from an existing user id, guarded by invContadores. The new id is
        ' returned as DocumentoId.
        app.MapPost("/api/inventario-fisico/contadores/desde-usuario", Function(req As AltaContadorUsuarioRequestDTO) As IResult
                                                                           Dim denegado = PermisosApi.Denegado("invContadores")
                                                                           If denegado IsNot Nothing Then
                                                                               Return denegado
                                                                           End If
                                                                           Try
                                                                               Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = InventarioFisicoPos.AltaContadorDesdeUsuario(req.UsuarioId)})
                                                                           Catch ex As Exception
                                                                               Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                           End Try
                                                                       End Function)

        app.MapPost("/api/inventario-fisico/contadores", Function(req As ContadorRequestDTO) As IResult
                                                             Dim denegado = PermisosApi.Denegado("invContadores")
                                                             If denegado IsNot Nothing Then
                                                                 Return denegado
                                                             End If
                                                             Try
                                                                 ' Passes every request field positionally to
                                                                 ' GuardarContador, including req.Id, the validity
                                                                 ' window and AlmacenIds. The id it returns is sent
                                                                 ' back.
                                                                 Dim id = InventarioFisicoPos.GuardarContador(req.Id, req.Codigo, req.Nombre, req.Telefono, req.Identificacion, req.Observaciones, req.Activo, req.UsuarioId, req.EsTemporal, req.VigenciaDesde, req.VigenciaHasta, req.AlmacenIds)
                                                                 Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                             Catch ex As Exception
                                                                 Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        app.MapPost("/api/inventario-fisico/ayudantes", Function(req As AltaAyudanteConteoRequestDTO) As IResult
                                                            Dim denegado = PermisosApi.Denegado("invAyudantesConteo")
                                                            If denegado IsNot Nothing Then Return denegado
                                                            Try
                                                                ' Registers a counting helper with Nombre, Usuario,
                                                                ' Password, VigenciaHasta and AlmacenIds, and passes
                                                                ' the session user as the one performing the action.
                                                                ' The single-line If ... Then Return above behaves
                                                                ' the same as the block form used elsewhere.
                                                                Dim id = InventarioFisicoPos.AltaAyudanteConteo(req.Nombre, req.Usuario, req.Password, req.VigenciaHasta, req.AlmacenIds, Sesion.UsuarioActualID)
                                                                Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                            Catch ex As Exception
                                                                Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                            End Try
                                                        End Function)

        app.MapPost("/api/inventario-fisico/ayudantes/baja", Function(req As BajaAyudanteConteoRequestDTO) As IResult
                                                                 Dim denegado = PermisosApi.Denegado("invAyudantesConteo")
                                                                 If denegado IsNot Nothing Then Return denegado
                                                                 Try
                                                                     ' Removes a helper by ContadorId, passing the
                                                                     ' session user to BajaAyudanteConteo. Success is an
                                                                     ' empty 200.
                                                                     InventarioFisicoPos.BajaAyudanteConteo(req.ContadorId, Sesion.UsuarioActualID)
                                                                     Return Results.Ok()
                                                                 Catch ex As Exception
                                                                     Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                 End Try
                                                             End Function)

        ' The presentation reads here carry no permission check; only saving a presentation is
        ' guarded.
        app.MapGet("/api/presentaciones/articulo/{articuloId}", Function(articuloId As Integer) As IResult
                                                                    Return Results.Ok(DataTableJson.AJson(PresentacionesPos.ObtenerPresentacionArticulo(articuloId)))
                                                                End Function)

        app.MapGet("/api/presentaciones/hermanos/{articuloId}", Function(articuloId As Integer, almacenId As Integer?) As IResult
                                                                    Return Results.Ok(DataTableJson.AJson(PresentacionesPos.ObtenerHermanos(articuloId, almacenId)))
                                                                End Function)

        app.MapGet("/api/presentaciones/opciones/{articuloId}", Function(articuloId As Integer, almacenId As Integer?) As IResult
                                                                    ' The result of ObtenerOpcionesDeVenta goes straight
                                                                    ' to Results.Ok, so the framework's JSON serializer
                                                                    ' handles it instead of DataTableJson.AJson.
                                                                    Return Results.Ok(PresentacionesPos.ObtenerOpcionesDeVenta(articuloId, almacenId))
                                                                End Function)

        app.MapGet("/api/presentaciones/consolidado", Function(almacenId As Integer?, filtro As String, soloVarias As Boolean?) As IResult
                                                          ' A missing filtro becomes an empty string and
                                                          ' soloVarias becomes False. A request with no query
                                                          ' string therefore passes (Nothing, "", False).
                                                          Return Results.Ok(DataTableJson.AJson(PresentacionesPos.ObtenerExistenciaConsolidada(almacenId, If(filtro, ""), If(soloVarias, False))))
                                                      End Function)

        app.MapGet("/api/presentaciones/diagnostico", Function() As IResult
                                                          Return Results.Ok(DataTableJson.AJson(PresentacionesPos.ObtenerDiagnosticoPresentaciones()))
                                                      End Function)

        app.MapPost("/api/presentaciones/guardar", Function(req As GuardarPresentacionRequestDTO) As IResult
                                                       ' Saving a presentation is guarded by the article
                                                       ' permission posArticulos, not by an inventory key.
                                                       Dim denegado = PermisosApi.Denegado("posArticulos")
                                                       If denegado IsNot Nothing Then
                                                           Return denegado
                                                       End If
                                                       Try
                                                           ' ArticuloId, PresentacionCodigo and Factor pass
                                                           ' through unchanged, with no range check on Factor
                                                           ' here, along with the session user.
                                                           PresentacionesPos.GuardarPresentacion(req.ArticuloId, req.PresentacionCodigo, req.Factor, Sesion.UsuarioActualID)
                                                           Return Results.Ok()
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        ' Opens a pre-inventory for a warehouse and branch. The pre-inventory writes share the
        ' invPreinventario key, except generating a count from one.
        app.MapPost("/api/preinventarios", Function(req As IniciarPreinventarioRequestDTO) As IResult
                                               Dim denegado = PermisosApi.Denegado("invPreinventario")
                                               If denegado IsNot Nothing Then Return denegado
                                               Try
                                                   Dim id = PreinventariosPos.IniciarPreinventario(req.AlmacenId, req.SucursalId, Sesion.UsuarioActualID, req.Observaciones)
                                                   Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                               Catch ex As Exception
                                                   Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        app.MapGet("/api/preinventarios", Function(almacenId As Integer?) As IResult
                                              ' Lists pre-inventories. almacenId is optional and
                                              ' is passed as Nothing when absent.
                                              Return Results.Ok(DataTableJson.AJson(PreinventariosPos.ObtenerPreinventarios(almacenId)))
                                          End Function)

        app.MapPost("/api/preinventarios/renglon", Function(req As RenglonPreinventarioRequestDTO) As IResult
                                                       Dim denegado = PermisosApi.Denegado("invPreinventario")
                                                       If denegado IsNot Nothing Then Return denegado
                                                       Try
                                                           ' Uses the same ContadorId normalization as the tag
                                                           ' count endpoint: only values above 0 are passed,
                                                           ' and anything else becomes Nothing. The id of the
                                                           ' captured row comes back as DocumentoId.
                                                           Dim id = PreinventariosPos.CapturarRenglon(req.PreinventarioId, req.Codigo, req.Cantidad, req.Ubicacion, If(If(req.ContadorId, 0) > 0, req.ContadorId, CType(Nothing, Integer?)), Sesion.UsuarioActualID)
                                                           Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        app.MapPost("/api/preinventarios/renglon/eliminar", Function(req As IdRequestDTO) As IResult
                                                                Dim denegado = PermisosApi.Denegado("invPreinventario")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    ' CInt narrows req.Id to Integer for
                                                                    ' EliminarRenglon. A value outside the Integer range
                                                                    ' raises an OverflowException, which the Catch
                                                                    ' returns as a 400. The close and cancel endpoints
                                                                    ' pass req.Id without this conversion.
                                                                    PreinventariosPos.EliminarRenglon(CInt(req.Id), Sesion.UsuarioActualID)
                                                                    Return Results.Ok()
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        app.MapGet("/api/preinventarios/{preinventarioId}/renglones", Function(preinventarioId As Long) As IResult
                                                                          Return Results.Ok(DataTableJson.AJson(PreinventariosPos.ObtenerRenglones(preinventarioId)))
                                                                      End Function)

        app.MapGet("/api/preinventarios/{preinventarioId}/diagnostico", Function(preinventarioId As Long, soloDiferencias As Boolean?) As IResult
                                                                            ' soloDiferencias defaults to True, so a request
                                                                            ' without the flag passes True. Sending
                                                                            ' soloDiferencias=false passes False.
                                                                            Return Results.Ok(DataTableJson.AJson(PreinventariosPos.ObtenerDiagnostico(preinventarioId, If(soloDiferencias, True))))
                                                                        End Function)

        app.MapPost("/api/preinventarios/cerrar", Function(req As IdRequestDTO) As IResult
                                                      Dim denegado = PermisosApi.Denegado("invPreinventario")
                                                      If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          ' Closing and cancelling a pre-inventory each take
                                                          ' only the id and the session user, and both answer
                                                          ' with an empty 200.
                                                          PreinventariosPos.CerrarPreinventario(req.Id, Sesion.UsuarioActualID)
                                                          Return Results.Ok()
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        app.MapPost("/api/preinventarios/cancelar", Function(req As IdRequestDTO) As IResult
                                                        Dim denegado = PermisosApi.Denegado("invPreinventario")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            PreinventariosPos.CancelarPreinventario(req.Id, Sesion.UsuarioActualID)
                                                            Return Results.Ok()
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                        End Try
                                                    End Function)

        app.MapPost("/api/preinventarios/generar-conteo", Function(req As GenerarConteoDesdePreinventarioRequestDTO) As IResult
                                                              ' Building a physical inventory from a pre-inventory
                                                              ' is guarded by invInventarioFisico, the key for
                                                              ' starting inventories, not by invPreinventario.
                                                              Dim denegado = PermisosApi.Denegado("invInventarioFisico")
                                                              If denegado IsNot Nothing Then Return denegado
                                                              Try
                                                                  ' A blank Politica defaults to "SOLO_DIFERENCIAS"
                                                                  ' here, not to the "CONTEOS_COINCIDEN" used when an
                                                                  ' inventory is started directly. The same empty
                                                                  ' field therefore yields different policies on the
                                                                  ' two routes. SoloDiferencias and BloqueaMovimientos
                                                                  ' pass through unchanged.
                                                                  Dim id = PreinventariosPos.GenerarInventarioDesdePreinventario(req.PreinventarioId, Sesion.UsuarioActualID, req.SoloDiferencias, If(String.IsNullOrWhiteSpace(req.Politica), "SOLO_DIFERENCIAS", req.Politica), req.BloqueaMovimientos)
                                                                  Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                              Catch ex As Exception
                                                                  Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                              End Try
                                                          End Function)

        app.MapGet("/api/inventario-fisico/sugerir-rotacion", Function(almacenId As Integer, dias As Integer?, minimo As Integer?) As IResult
                                                                  ' almacenId is a non-nullable Integer, so a request
                                                                  ' without it fails binding and is rejected before
                                                                  ' the handler runs. dias defaults to 90 and minimo
                                                                  ' to 10, so ?almacenId=3 passes (3, 90, 10).
                                                                  Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.SugerirAltaRotacion(almacenId, If(dias, 90), If(minimo, 10))))
                                                              End Function)

        app.MapPost("/api/inventario-fisico/clasificar", Function(req As ClasificarArticulosRequestDTO) As IResult
                                                             ' Classifying articles and saving cycles share the
                                                             ' invCiclosConteo key.
                                                             Dim denegado = PermisosApi.Denegado("invCiclosConteo")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 ' ClasificarArticulos returns an id, which is sent
                                                                 ' as DocumentoId.
                                                                 Dim id = InventarioFisicoPos.ClasificarArticulos(req.ArticuloIds, req.Clasificacion, Sesion.UsuarioActualID)
                                                                 Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                             Catch ex As Exception
                                                                 Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        app.MapGet("/api/inventario-fisico/ciclos", Function(almacenId As Integer?) As IResult
                                                        ' Lists count cycles. almacenId is optional and is
                                                        ' passed as Nothing when absent.
                                                        Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerCiclosConteo(almacenId)))
                                                    End Function)

        app.MapPost("/api/inventario-fisico/ciclos", Function(req As CicloConteoRequestDTO) As IResult
                                                         Dim denegado = PermisosApi.Denegado("invCiclosConteo")
                                                         If denegado IsNot Nothing Then Return denegado
                                                         Try
                                                             ' Cycle fields are passed positionally.
                                                             ' FrecuenciaMeses and DiaDelMes are not checked
                                                             ' here, so any range rule belongs to
                                                             ' GuardarCicloConteo.
                                                             Dim id = InventarioFisicoPos.GuardarCicloConteo(req.Id, req.AlmacenId, req.LineaId, req.Clasificacion, req.FrecuenciaMeses, req.DiaDelMes, req.Activo)
                                                             Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        app.MapPost("/api/inventario-fisico/ciclos/ejecutar", Function(req As EjecutarCicloRequestDTO) As IResult
                                                                  ' Running a cycle is guarded by invInventarioFisico
                                                                  ' instead of invCiclosConteo, matching the other
                                                                  ' routes that start an inventory.
                                                                  Dim denegado = PermisosApi.Denegado("invInventarioFisico")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ' The id returned by EjecutarCicloConteo is sent
                                                                      ' back as DocumentoId.
                                                                      Dim id = InventarioFisicoPos.EjecutarCicloConteo(req.CicloId, req.SucursalId, Sesion.UsuarioActualID)
                                                                      Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = id})
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/marbete/por-numero/{numeroMarbete}", Function(inventarioFisicoId As Long, numeroMarbete As Integer) As IResult
                                                                                                          ' The object found is returned as it stands, without
                                                                                                          ' DataTableJson.AJson.
                                                                                                          Dim encontrado = InventarioFisicoPos.BuscarMarbetePorNumero(inventarioFisicoId, numeroMarbete)
                                                                                                          If encontrado Is Nothing Then
                                                                                                              ' A Nothing result becomes a 404 with no body.
                                                                                                              Return Results.NotFound()
                                                                                                          End If
                                                                                                          Return Results.Ok(encontrado)
                                                                                                      End Function)

        ' The literal segment marbete keeps this template apart from
        ' /{inventarioFisicoId}/marbetes. In "marbete/7" and "7/marbetes" the literals sit in
        ' different positions, so each URL matches a single route. A Nothing result becomes a 404.
        app.MapGet("/api/inventario-fisico/marbete/{marbeteId}", Function(marbeteId As Long) As IResult
                                                                     Dim encontrado = InventarioFisicoPos.ObtenerMarbetePorId(marbeteId)
                                                                     If encontrado Is Nothing Then
                                                                         Return Results.NotFound()
                                                                     End If
                                                                     Return Results.Ok(encontrado)
                                                                 End Function)

        app.MapGet("/api/inventario-fisico/{inventarioFisicoId}/marbetes", Function(inventarioFisicoId As Long) As IResult
                                                                               Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerMarbetes(inventarioFisicoId)))
                                                                           End Function)

        app.MapGet("/api/inventario-fisico", Function(almacenId As Integer?) As IResult
                                                 ' Lists physical inventories, optionally for one
                                                 ' warehouse, with no permission key checked.
                                                 Return Results.Ok(DataTableJson.AJson(InventarioFisicoPos.ObtenerInventariosFisicos(almacenId)))
                                             End Function)

        app.MapPost("/api/inventario-fisico/cerrar", Function(req As CerrarInventarioFisicoRequestDTO) As IResult
                                                         Dim denegado = PermisosApi.Denegado("invInventarioFisico")
                                                         If denegado IsNot Nothing Then
                                                             Return denegado
                                                         End If
                                                         Try
                                                             ' Closing returns the ids produced by
                                                             ' CerrarInventarioFisico inside IdsResponseDTO.Ids.
                                                             ' An empty list still answers 200.
                                                             Dim movimientos = InventarioFisicoPos.CerrarInventarioFisico(req.InventarioFisicoId, Sesion.UsuarioActualID)
                                                             Return Results.Ok(New IdsResponseDTO() With {.Ids = movimientos})
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        app.MapGet("/api/reportes-inventario-fisico/diferencias", Function(inventarioFisicoId As Long, soloDiferencias As Boolean?) As IResult
                                                                      ' Report endpoints check permissions but, unlike the
                                                                      ' POST handlers, have no Try, so a failing query is
                                                                      ' not turned into a 400.
                                                                      Dim denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico")
                                                                      If denegado IsNot Nothing Then
                                                                          Return denegado
                                                                      End If
                                                                      ' soloDiferencias defaults to True when absent.
                                                                      Return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerDiferencias(inventarioFisicoId, If(soloDiferencias, True))))
                                                                  End Function)

        ' desde and hasta are required non-nullable Date query values. A missing or unparseable
        ' date is rejected at binding, before the permission check runs.
        app.MapGet("/api/reportes-inventario-fisico/exactitud", Function(desde As Date, hasta As Date, almacenId As Integer?) As IResult
                                                                    Dim denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico")
                                                                    If denegado IsNot Nothing Then
                                                                        Return denegado
                                                                    End If
                                                                    Return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerExactitud(desde, hasta, almacenId)))
                                                                End Function)

        app.MapGet("/api/reportes-inventario-fisico/avance", Function(inventarioFisicoId As Long) As IResult
                                                                 ' Progress also passes the counting key
                                                                 ' invFisicoConteo, in addition to the two report
                                                                 ' keys the other inventory reports pass.
                                                                 Dim denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico", "invFisicoConteo")
                                                                 If denegado IsNot Nothing Then
                                                                     Return denegado
                                                                 End If
                                                                 Return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerAvance(inventarioFisicoId)))
                                                             End Function)

        app.MapGet("/api/reportes-inventario-fisico/contadores", Function(desde As Date, hasta As Date, almacenId As Integer?) As IResult
                                                                     ' Counter performance adds invContadores to the
                                                                     ' report keys. almacenId is optional.
                                                                     Dim denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico", "invContadores")
                                                                     If denegado IsNot Nothing Then
                                                                         Return denegado
                                                                     End If
                                                                     Return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerDesempenoContadores(desde, hasta, almacenId)))
                                                                 End Function)

        app.MapGet("/api/reportes-inventario-fisico/reincidentes", Function(desde As Date, hasta As Date, minimoVeces As Integer?, almacenId As Integer?) As IResult
                                                                       Dim denegado = PermisosApi.Denegado("invRepFisico", "invInventarioFisico")
                                                                       If denegado IsNot Nothing Then
                                                                           Return denegado
                                                                       End If
                                                                       ' minimoVeces defaults to 2 when absent. A request
                                                                       ' with only the two dates passes (desde, hasta, 2,
                                                                       ' Nothing).
                                                                       Return Results.Ok(DataTableJson.AJson(ReportesInventarioFisicoPos.ObtenerReincidentes(desde, hasta, If(minimoVeces, 2), almacenId)))
                                                                   End Function)

        app.MapGet("/api/reportes-inventario/existencia-costo-sucursal", Function(sucursalId As Integer?) As IResult
                                                                             ' The cost-by-branch and cost-by-warehouse reports
                                                                             ' pass the same two keys to PermisosApi.Denegado,
                                                                             ' each listing its own key first.
                                                                             Dim denegado = PermisosApi.Denegado("invRepExistenciaCostoSucursal", "invRepExistenciaCostoAlmacen")
                                                                             If denegado IsNot Nothing Then
                                                                                 Return denegado
                                                                             End If
                                                                             Return Results.Ok(DataTableJson.AJson(ReportesInventarioPos.ObtenerExistenciaCostoPorSucursal(sucursalId)))
                                                                         End Function)

        app.MapGet("/api/reportes-inventario/existencia-costo-almacen", Function(almacenId As Integer?) As IResult
                                                                            Dim denegado = PermisosApi.Denegado("invRepExistenciaCostoAlmacen", "invRepExistenciaCostoSucursal")
                                                                            If denegado IsNot Nothing Then
                                                                                Return denegado
                                                                            End If
                                                                            Return Results.Ok(DataTableJson.AJson(ReportesInventarioPos.ObtenerExistenciaCostoPorAlmacen(almacenId)))
                                                                        End Function)

        ' Shortages by branch and the multi-unit article list have no permission check, unlike the
        ' two cost reports above.
        app.MapGet("/api/reportes-inventario/faltantes-sucursal", Function(sucursalId As Integer?) As IResult
                                                                      Return Results.Ok(DataTableJson.AJson(ReportesInventarioPos.ObtenerFaltantesPorSucursal(sucursalId)))
                                                                  End Function)

        app.MapGet("/api/reportes-inventario/articulos-multi-unidad", Function() As IResult
                                                                          Return Results.Ok(DataTableJson.AJson(ReportesInventarioPos.ObtenerArticulosMultiUnidad()))
                                                                      End Function)
    End Sub

End Module
End Namespace
