' Registers the HTTP endpoints for banks, payment terminals, account commissions, payment
' reassignment, branch bank assignment, card reports and bank reconciliation. Each handler runs an
' optional permission check first. It then makes a single call into BancosTerminalesPos,
' CatalogosPos or ConciliacionBancariaPos. DataTable results are passed through
' DataTableJson.AJson before being wrapped in Results.Ok, and other results are returned as they
' come. Exceptions thrown inside each handler's Try block become a 400 response whose
' ErrorResponseDTO carries only the exception message. Mapear must run on the WebApplication
' before it starts serving, so that the routes exist.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module BancosTerminalesEndpoints
    ''' <summary>
    ''' Every handler shares one shape: a permission check outside the Try, then a single call
    ''' inside it. As a result, an exception raised by the permission helpers is not converted into
    ''' an ErrorResponseDTO by these Catch blocks.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/bancos",
                   Function(soloActivos As Boolean?) As IResult
                       Try
                           ' soloActivos comes from the query string as Boolean?. When the client
                           ' omits it, If(soloActivos, True) passes True. The client therefore has
                           ' to send soloActivos=false explicitly to pass False.
                           Return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ObtenerBancos(If(soloActivos, True))))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapPost("/api/bancos",
                    Function(req As GuardarBancoRequestDTO) As IResult
                        ' Denegado returns Nothing when the check passes, or an IResult that is
                        ' returned as-is, which skips the save. The colon keeps the check and its
                        ' early return on one line.
                        Dim d = PermisosApi.Denegado("tesBancos") : If d IsNot Nothing Then Return d
                        Try
                            ' GuardarBanco's return value is sent back as the Id of the saved
                            ' record. The client receives it whether req.Id identified an existing
                            ' bank or not.
                            Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = BancosTerminalesPos.GuardarBanco(req.Id, req.ClaveSat, req.Nombre, req.RazonSocial, req.Activo)})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/tesoreria/repositorios/{id}/comisiones",
                   Function(id As Integer) As IResult
                       Try
                           ' The account id comes from the {id} route segment. No permission check
                           ' runs here, so the result depends only on what
                           ' ObtenerComisionesDeCuenta returns for that id.
                           Return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ObtenerComisionesDeCuenta(id)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapPost("/api/tesoreria/repositorios/comisiones",
                    Function(req As GuardarComisionCuentaRequestDTO) As IResult
                        Dim d = PermisosApi.Denegado("tesComisionesTerminalEditar") : If d IsNot Nothing Then Return d
                        Try
                            ' The response is Valor True only when GuardarComisionDeCuenta returns
                            ' without throwing. Any failure becomes a 400 with the message
                            ' instead.
                            BancosTerminalesPos.GuardarComisionDeCuenta(req.RepositorioId, req.FormaPagoId,
                                                         req.ComisionPorcentaje, req.ComisionFija, req.ComisionIvaTasa,
                                                         req.UsuarioId)
                            Return Results.Ok(New BooleanResponseDTO With {.Valor = True})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/terminales/puede-editar-comisiones",
                   Function(usuarioId As Integer) As IResult
                       Try
                           ' The boolean from PuedeEditarComisiones is returned inside
                           ' BooleanResponseDTO, so the client can query that result for the given
                           ' usuarioId.
                           Return Results.Ok(New BooleanResponseDTO With {.Valor = BancosTerminalesPos.PuedeEditarComisiones(usuarioId)})
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/cajas/{cajaId}/terminales",
                   Function(cajaId As Integer) As IResult
                       Try
                           Return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ObtenerTerminalesDeCaja(cajaId)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/cajas/{cajaId}/terminales-cobro",
                   Function(cajaId As Integer, formaPagoId As Integer) As IResult
                       Try
                           ' A cajaId of zero or below is turned into a null Integer?, so a
                           ' request with cajaId=0 calls ObtenerOpcionesDeCobro(Nothing,
                           ' formaPagoId). The CType is required: without it, If would infer
                           ' Integer and the Nothing branch would become 0. The result is returned
                           ' directly rather than through DataTableJson.AJson.
                           Return Results.Ok(BancosTerminalesPos.ObtenerOpcionesDeCobro(If(cajaId <= 0, CType(Nothing, Integer?), cajaId), formaPagoId))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapPost("/api/terminales",
                    Function(req As GuardarTerminalRequestDTO) As IResult
                        ' The first check is given both permission names and is applied on every
                        ' save.
                        Dim m = PermisosApi.Denegado("tesBancos", "tesComisionesTerminalEditar") : If m IsNot Nothing Then Return m
                        ' CambiaLaComision compares the requested commission values for req.Id. It
                        ' is called outside the Try, so an exception here is not turned into an
                        ' ErrorResponseDTO.
                        If BancosTerminalesPos.CambiaLaComision(req.Id, req.ComisionPorcentaje, req.ComisionFija, req.ComisionIvaTasa) Then
                            ' When the commission fields change, tesComisionesTerminalEditar is
                            ' additionally checked on its own. A caller who passes the first check
                            ' therefore still needs it to alter the commission.
                            Dim c = PermisosApi.Denegado("tesComisionesTerminalEditar") : If c IsNot Nothing Then Return c
                        End If
                        Try
                            ' The id returned by GuardarTerminal is sent back in
                            ' GuardarCatalogoSimpleResponseDTO. EsDefault and Activo are forwarded
                            ' unchanged.
                            Dim id = BancosTerminalesPos.GuardarTerminal(req.Id, req.CajaId, req.FormaPagoId, req.RepositorioId, req.Afiliacion,
                                                               req.ComisionPorcentaje, req.ComisionFija, req.ComisionIvaTasa,
                                                               req.Activo, req.UsuarioId, req.EsDefault)
                            Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = id})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/pagos/reasignar",
                   Function(desde As Date, hasta As Date, sucursalId As Integer?, cajaId As Integer?) As IResult
                       Dim d = PermisosApi.Denegado("tesReasignarCuentaPago") : If d IsNot Nothing Then Return d
                       Try
                           ' A filter that is null or zero or below is passed as Nothing. For
                           ' example, sucursalId=0 and cajaId=5 become (Nothing, 5). The dates are
                           ' forwarded unchanged.
                           Return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ListarPagosParaReasignar(
                               desde, hasta, If(sucursalId Is Nothing OrElse sucursalId.Value <= 0, CType(Nothing, Integer?), sucursalId),
                               If(cajaId Is Nothing OrElse cajaId.Value <= 0, CType(Nothing, Integer?), cajaId))))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/pagos/{pagoId}/destinos",
                   Function(pagoId As Long) As IResult
                       ' The reassignment destinations require the same tesReasignarCuentaPago
                       ' permission as the listing and the reassignment itself. The result object
                       ' is returned without DataTableJson conversion.
                       Dim d = PermisosApi.Denegado("tesReasignarCuentaPago") : If d IsNot Nothing Then Return d
                       Try
                           Return Results.Ok(BancosTerminalesPos.ObtenerDestinosDeReasignacion(pagoId))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        ' This shares the /api/pagos/reasignar path with the listing above; only the HTTP verb
        ' distinguishes the two routes.
        app.MapPost("/api/pagos/reasignar",
                    Function(req As ReasignarPagoRequestDTO) As IResult
                        Dim d = PermisosApi.Denegado("tesReasignarCuentaPago") : If d IsNot Nothing Then Return d
                        Try
                            ' Both TerminalId and RepositorioId are forwarded together with Motivo
                            ' and UsuarioId. Valor True is returned only after
                            ' ReasignarCuentaDePago finishes without throwing.
                            BancosTerminalesPos.ReasignarCuentaDePago(req.PagoId, req.TerminalId, req.RepositorioId, req.Motivo, req.UsuarioId)
                            Return Results.Ok(New BooleanResponseDTO With {.Valor = True})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        ' Deletion is exposed as a POST to an /eliminar sub-route and is guarded only by
        ' tesComisionesTerminalEditar.
        app.MapPost("/api/terminales/{id}/eliminar",
                    Function(id As Integer) As IResult
                        Dim d = PermisosApi.Denegado("tesComisionesTerminalEditar") : If d IsNot Nothing Then Return d
                        Try
                            BancosTerminalesPos.EliminarTerminal(id)
                            Return Results.Ok(New BooleanResponseDTO With {.Valor = True})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/sucursales/bancos-para-combo",
                   Function() As IResult
                       Try
                           ' The combo data comes from CatalogosPos rather than
                           ' BancosTerminalesPos and is converted with DataTableJson.AJson.
                           Return Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerBancosParaSucursal()))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapPost("/api/sucursales/{id}/banco",
                    Function(id As Integer, repositorioBancoId As Integer?) As IResult
                        Dim d = PermisosApi.Denegado("crudSucursales") : If d IsNot Nothing Then Return d
                        Try
                            ' repositorioBancoId is read from the query string. A missing value or
                            ' a value of zero or below is passed as Nothing, so
                            ' repositorioBancoId=0 and an omitted parameter reach
                            ' AsignarBancoDeSucursal identically.
                            CatalogosPos.AsignarBancoDeSucursal(id, If(repositorioBancoId Is Nothing OrElse repositorioBancoId.Value <= 0,
                                CType(Nothing, Integer?), repositorioBancoId))
                            Return Results.Ok(New BooleanResponseDTO With {.Valor = True})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/terminales/comisiones",
                   Function(desde As Date, hasta As Date, sucursalId As Integer?, cajaId As Integer?, formaPagoId As Integer?, repositorioId As Integer?) As IResult
                       ' This check is given three permission names, and the movimientos-tarjeta
                       ' report below uses the same three.
                       Dim d = PermisosApi.Denegado("tesComisionesTerminal", "tesCobrosTerminal", "tesConciliacion") : If d IsNot Nothing Then Return d
                       Try
                           ' Unlike the reassignment listing, these nullable filters are forwarded
                           ' without normalisation. A sucursalId of 0 therefore reaches
                           ' ReporteComisionesTerminal as 0, not Nothing.
                           Return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ReporteComisionesTerminal(
                               desde, hasta, sucursalId, cajaId, formaPagoId, repositorioId)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/terminales/movimientos-tarjeta",
                   Function(desde As Date, hasta As Date, modo As Integer, sucursalId As Integer?, cajaId As Integer?,
                            formaPagoId As Integer?, repositorioId As Integer?) As IResult
                       Dim d = PermisosApi.Denegado("tesComisionesTerminal", "tesCobrosTerminal", "tesConciliacion") : If d IsNot Nothing Then Return d
                       Try
                           ' CType from Integer to an enum performs no range check. A modo value
                           ' that matches no ModoMovimientosTarjeta member, such as 99, still
                           ' converts and is passed on as that number.
                           Dim m = CType(modo, BancosTerminalesPos.ModoMovimientosTarjeta)
                           Return Results.Ok(DataTableJson.AJson(BancosTerminalesPos.ReporteMovimientosTarjeta(
                               desde, hasta, m, sucursalId, cajaId, formaPagoId, repositorioId)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/conciliacion/grupos",
                   Function(repositorioId As Integer, desde As Date, hasta As Date) As IResult
                       Try
                           ' Groups for one repository and date range are returned as JSON without
                           ' a permission check in this handler.
                           Return Results.Ok(DataTableJson.AJson(ConciliacionBancariaPos.ObtenerGruposTabla(repositorioId, desde, hasta)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapPost("/api/conciliacion/emparejar",
                    Function(req As EmparejarConciliacionRequestDTO) As IResult
                        Dim d = PermisosApi.Denegado("tesConciliacion") : If d IsNot Nothing Then Return d
                        Try
                            ' A DiasDesfase of zero or below falls back to 3. For example, 0 or -2
                            ' becomes 3, while 5 stays 5. This endpoint returns the pairing result
                            ' without passing a user id.
                            Dim dias As Integer = If(req.DiasDesfase > 0, req.DiasDesfase, 3)
                            Return Results.Ok(ConciliacionBancariaPos.Emparejar(req.RepositorioId, req.Desde, req.Hasta, req.Lineas, dias))
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapPost("/api/conciliacion/conciliar",
                    Function(req As EmparejarConciliacionRequestDTO) As IResult
                        Dim d = PermisosApi.Denegado("tesConciliacion") : If d IsNot Nothing Then Return d
                        Try
                            Dim dias As Integer = If(req.DiasDesfase > 0, req.DiasDesfase, 3)
                            ' The same DiasDesfase fallback of 3 applies here. This variant also
                            ' passes req.UsuarioId, and it reuses EmparejarConciliacionRequestDTO
                            ' as its request body.
                            Return Results.Ok(ConciliacionBancariaPos.EmparejarYConciliar(req.RepositorioId, req.Desde, req.Hasta, req.Lineas, req.UsuarioId, dias))
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/conciliacion/historial",
                   Function(repositorioId As Integer, desde As Date, hasta As Date) As IResult
                       Try
                           ' The history lookup takes the same repositoryId and date-range
                           ' arguments as the groups endpoint and uses the same DataTableJson
                           ' conversion.
                           Return Results.Ok(DataTableJson.AJson(ConciliacionBancariaPos.ObtenerHistorial(repositorioId, desde, hasta)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapPost("/api/conciliacion/{id}/deshacer",
                    Function(id As Integer, usuarioId As Integer?) As IResult
                        Dim d = PermisosApi.Denegado("tesConciliacion") : If d IsNot Nothing Then Return d
                        ' A missing usuarioId is passed to UsuarioNoCoincide as 0 through
                        ' GetValueOrDefault. A non-null result from that helper ends the request
                        ' before anything is undone.
                        Dim noCoincide = PermisosApi.UsuarioNoCoincide(usuarioId.GetValueOrDefault()) : If noCoincide IsNot Nothing Then Return noCoincide
                        Try
                            ' If usuarioId is null and the check above let the request through,
                            ' .Value throws InvalidOperationException. The Catch below returns
                            ' that as a 400.
                            ConciliacionBancariaPos.Deshacer(id, usuarioId.Value)
                            Return Results.Ok(New BooleanResponseDTO With {.Valor = True})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)
    End Sub
End Module
End Namespace
