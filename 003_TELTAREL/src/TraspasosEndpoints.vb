' Maps the HTTP endpoints for stock transfers between warehouses: requests, direct shipments,
' fulfilment, reception, returns, closing and cancelling, plus queries, a cashier panel, a
' long-poll wait for cashier notices and two reports. Each handler asks PermisosApi for a denial
' result before its main TraspasosPos call, and returns that result unchanged when it is not
' Nothing. Every POST and some GETs wrap the TraspasosPos call in Try and turn any exception into
' a 400 carrying only the exception message. Table-shaped query results go through
' DataTableJson.AJson before being returned.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing
Imports TELTAREL.Core

Namespace TELTAREL
''' <summary>
''' Holds a single entry point, Mapear, which registers every route on the WebApplication, so it has
''' to run during startup before the app starts serving.
''' </summary>
Public Module TraspasosEndpoints

    ''' <summary>Endpoints CRUD y utilidades de traspasos.CAU-34.</summary>
    Public Sub Mapear(app As WebApplication)

        ' The branch (Rama) sent in the body decides which "Solicitud" permission is checked, and
        ' the same branch is stored through CrearSolicitud.
        app.MapPost(
            "/api/traspasos/solicitud",
            Function(req As CrearSolicitudTraspasoRequestDTO) As IResult
                ' Denial pattern used throughout: Nothing means allowed; any other value is
                ' already an IResult and goes straight back to the client, so TraspasosPos is
                ' never reached.
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    PermisosApi.PermisoTraspaso(req.Rama, "Solicitud"))
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim id = TraspasosPos.CrearSolicitud(req.AlmacenSolicitanteId,
                                                         req.SucursalId, req.UsuarioId,
                                                         req.Lineas, req.Observaciones, req.Rama)

                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    ' Validation errors raised inside TraspasosPos arrive here too, so the client
                    ' sees their message text in the 400 body.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost(
            "/api/traspasos/envio-directo",
            Function(req As EnvioDirectoTraspasoRequestDTO) As IResult
                ' CAU-34: el envio directo pertenece al documento Envio, cuyas
                ' ramas son EA (Eventual Almacen) y MS (Mercancia Sobrante);
                ' si el usuario tiene permiso sobre al menos una, pasa.
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    PermisosApi.PermisoTraspaso("EA", "Surtir"))
                ' The MS check only runs when EA was denied, so either branch's Surtir permission
                ' is enough; when both deny, the client receives the MS denial, not the EA one.
                If denegado IsNot Nothing Then
                    denegado = PermisosApi.DenegadoSalvoTurno(
                        "TRASPASOS",
                        PermisosApi.PermisoTraspaso("MS", "Surtir"))
                End If
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The last argument is a literal empty string rather than a field of the
                    ' request, unlike the other writes, which pass req.Rama.
                    Dim id = TraspasosPos.EnviarDirecto(req.AlmacenOrigenId,
                                                        req.AlmacenDestinoId,
                                                        req.UsuarioId,
                                                        req.Lineas, req.Observaciones, "")
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Fulfilment is linked to an existing request through SolicitudId; the Surtir permission
        ' is checked against the branch sent in the body.
        app.MapPost(
            "/api/traspasos/surtido",
            Function(req As RegistrarSurtidoRequestDTO) As IResult
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    PermisosApi.PermisoTraspaso(req.Rama, "Surtir"))
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim id = TraspasosPos.RegistrarSurtido(req.AlmacenSurtidorId,
                                                           req.SucursalId,
                                                           req.UsuarioId, req.SolicitudId,
                                                           req.Lineas, req.Observaciones,
                                                           req.Rama)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Reception is linked to a fulfilment through SurtidoId and needs the Recepcion permission
        ' for the body's branch.
        app.MapPost(
            "/api/traspasos/recepcion",
            Function(req As RegistrarRecepcionRequestDTO) As IResult
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    PermisosApi.PermisoTraspaso(req.Rama, "Recepcion"))
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim id = TraspasosPos.RegistrarRecepcion(req.AlmacenReceptorId,
                                                             req.SucursalId,
                                                             req.UsuarioId, req.SurtidoId,
                                                             req.Lineas, req.Observaciones,
                                                             req.Rama)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost(
            "/api/traspasos/regreso",
            Function(req As RegistrarRegresoRequestDTO) As IResult
                ' Uses Denegado instead of DenegadoSalvoTurno and passes no "TRASPASOS" argument.
                ' Recepcion is tried first and Surtir only if that is denied, so either permission
                ' on the body's branch lets the return through.
                Dim denegado = PermisosApi.Denegado(
                    PermisosApi.PermisoTraspaso(req.Rama, "Recepcion"))
                If denegado IsNot Nothing Then
                    denegado = PermisosApi.Denegado(
                        PermisosApi.PermisoTraspaso(req.Rama, "Surtir"))
                End If
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' No warehouse id is passed here; the return is tied to a fulfilment by
                    ' SurtidoId and carries MotivoIncidencia alongside the usual observations.
                    Dim id = TraspasosPos.RegistrarRegreso(req.SucursalId, req.UsuarioId,
                                                           req.SurtidoId, req.Lineas,
                                                           req.MotivoIncidencia,
                                                           req.Observaciones, req.Rama)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost(
            "/api/traspasos/devolucion",
            Function(req As RegistrarDevolucionTraspasoRequestDTO) As IResult
                ' Like the return endpoint, this uses Denegado without "TRASPASOS", but accepts
                ' only the single Devolucion permission.
                Dim denegado = PermisosApi.Denegado(
                    PermisosApi.PermisoTraspaso(req.Rama, "Devolucion"))
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim id = TraspasosPos.RegistrarDevolucion(req.AlmacenDevuelveId,
                                                              req.SucursalId, req.UsuarioId,
                                                              req.RecepcionId, req.Lineas,
                                                              req.Observaciones, req.Rama)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost(
            "/api/traspasos/solicitud/cerrar",
            Function(req As CerrarSolicitudRequestDTO) As IResult
                ' The branch is read from the stored request, not from the body, so the client
                ' cannot choose which branch's permissions apply. This lookup is outside the Try,
                ' so an exception here is not converted into a 400.
                Dim rama = TraspasosPos.ObtenerRamaDocumento(req.SolicitudId)
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    PermisosApi.PermisoTraspaso(rama, "Solicitud"),
                    PermisosApi.PermisoTraspaso(rama, "Surtir"))
                If denegado IsNot Nothing Then Return denegado
                Try
                    TraspasosPos.CerrarSolicitud(req.SolicitudId, req.UsuarioId,
                                                 req.Motivo)
                    ' Closing produces an empty 200; unlike the other writes, no document id is
                    ' returned.
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' desde and hasta are non-nullable DateTime parameters, so the framework rejects a call
        ' that omits or cannot parse either one before this handler runs.
        app.MapGet(
            "/api/traspasos/solicitudes",
            Function(rama As String, estatus As String, desde As DateTime, hasta As DateTime) As IResult
                ' The two fixed permission names are passed next to the branch-derived ones, so
                ' they apply whatever rama is requested.
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    PermisosApi.PermisoTraspaso(rama, "Solicitud"),
                    PermisosApi.PermisoTraspaso(rama, "Surtir"),
                    "traMsConsulta", "traEaConsulta")
                If denegado IsNot Nothing Then Return denegado

                ' There is no Try here; an exception from ObtenerSolicitudes propagates to the
                ' ASP.NET pipeline instead of becoming a 400 with a message.
                Return Results.Ok(DataTableJson.AJson(
                    TraspasosPos.ObtenerSolicitudes(rama, estatus, desde, hasta)))
            End Function)

        app.MapGet(
            "/api/traspasos/solicitud/{solicitudId}/cadena",
            Function(solicitudId As Long) As IResult
                ' solicitudId is bound as Long, so a non-numeric route segment fails binding; the
                ' permissions checked do not depend on any branch.
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    "traMsConsulta",
                    "traEaConsulta", "traRepTrazabilidad")
                If denegado IsNot Nothing Then Return denegado

                Return Results.Ok(DataTableJson.AJson(
                    TraspasosPos.ObtenerCadenaSolicitud(solicitudId)))
            End Function)

        app.MapGet(
            "/api/traspasos/pendientes-caja",
            Function() As IResult
                ' Both the first entry of TraspasosPos.PermisosCaja and the whole PermisosCaja are
                ' passed; the panel and notice-wait endpoints use the same pair, so the three
                ' cashier endpoints share one permission set.
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    TraspasosPos.PermisosCaja(0),
                    TraspasosPos.PermisosCaja)
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The PendientesCaja result is returned as it is, without DataTableJson
                    ' conversion.
                    Return Results.Ok(TraspasosPos.PendientesCaja())
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet(
            "/api/traspasos/panel",
            Function(dias As Integer?) As IResult
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    TraspasosPos.PermisosCaja(0),
                    TraspasosPos.PermisosCaja)
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Results.Ok(DataTableJson.AJson(
                        TraspasosPos.PanelTraspasos(If(dias, 7))))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost(
            "/api/traspasos/envio/cancelar",
            Function(req As CancelarMovimientoRequestDTO) As IResult
                ' El documento "Envio" esta permitido por cualquiera de las
                ' ramas MS (Mercancia Sobrante) o EA (Eventual Almacen).
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS", "traMsSurtir", "traEaSurtir")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The shipment to cancel is identified only by DocumentoId in the body; no
                    ' branch lookup is done, so the two fixed Surtir permissions above are the
                    ' only gate.
                    Dim id = TraspasosPos.CancelarEnvio(req.DocumentoId,
                                                        req.UsuarioId, req.Motivo)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet(
            "/api/traspasos/avisos-caja/esperar",
            Async Function(gen As Long?, ctx As HttpContext) As Task(Of IResult)
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    TraspasosPos.PermisosCaja(0),
                    TraspasosPos.PermisosCaja)
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A missing gen becomes 0. The fixed value 25000 and the request's abort token
                    ' are handed to EsperarAvisosCaja, so a client disconnect can end the wait; if
                    ' that raises an exception, the catch below reports it as a 400.
                    Dim resp = Await TraspasosPos.EsperarAvisosCaja(gen.GetValueOrDefault(), 25000, ctx.RequestAborted)
                    Return Results.Ok(resp)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet(
            "/api/traspasos/en-transito",
            Function() As IResult
                ' Fixed permission names, none derived from a branch; there is no Try, so failures
                ' propagate to the pipeline.
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    "traMsRecepcion", "traTransito", "traEaRecepcion")
                If denegado IsNot Nothing Then Return denegado

                Return Results.Ok(DataTableJson.AJson(
                    TraspasosPos.ObtenerMercanciaEnTransito()))
            End Function)

        app.MapGet(
            "/api/traspasos/reporte-trazabilidad",
            Function(desde As Date, hasta As Date) As IResult
                ' Only the single report permission is checked, through Denegado without
                ' "TRASPASOS"; desde and hasta are both required by binding.
                Dim denegado = PermisosApi.Denegado(
                    "traRepTrazabilidad")
                If denegado IsNot Nothing Then Return denegado

                Return Results.Ok(DataTableJson.AJson(
                    TraspasosPos.ObtenerReporteTrazabilidad(desde, hasta)))
            End Function)

        app.MapGet(
            "/api/traspasos/reporte-incidencias",
            Function(desde As Date, hasta As Date, motivo As String) As IResult
                ' motivo goes to ObtenerReporteIncidencias unchanged, alongside the date range.
                Dim denegado = PermisosApi.Denegado(
                    "traRepIncidencias")
                If denegado IsNot Nothing Then Return denegado

                Return Results.Ok(DataTableJson.AJson(
                    TraspasosPos.ObtenerReporteIncidencias(desde, hasta, motivo)))
            End Function)

        app.MapGet(
            "/api/traspasos/{documentoId}/lineas-pendientes-surtido",
            Function(documentoId As Long, almacenId As Integer?) As IResult
                ' As when closing a request, the branch comes from the stored document and is
                ' looked up outside any Try. Any of Surtir, Recepcion or Devolucion on that branch
                ' is offered to the check, and almacenId is passed as Nothing when it is omitted
                ' from the query.
                Dim rama = TraspasosPos.ObtenerRamaDocumento(documentoId)
                Dim denegado = PermisosApi.DenegadoSalvoTurno(
                    "TRASPASOS",
                    PermisosApi.PermisoTraspaso(rama, "Surtir"),
                    PermisosApi.PermisoTraspaso(rama, "Recepcion"),
                    PermisosApi.PermisoTraspaso(rama, "Devolucion"))
                If denegado IsNot Nothing Then Return denegado

                Return Results.Ok(DataTableJson.AJson(
                    TraspasosPos.ObtenerLineasPendientesSurtido(documentoId, almacenId)))
            End Function)

    End Sub

End Module
End Namespace
