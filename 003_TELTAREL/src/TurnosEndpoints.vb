' Exposes the shift (turno) system over HTTP as minimal-API routes under /api/turnos, each a thin
' adapter from a request to one TurnosPos call. Every handler first calls PermisosApi.Denegado
' with the permission names that route admits, and the two-argument If operator returns that value
' whenever it is not Nothing, so the TurnosPos work runs only when Denegado yields Nothing. Cuerpo
' then runs the call and turns its value into 200 OK, or any thrown exception into 400 carrying
' the message. The routes exist only after Mapear has been called on the app.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
' Endpoints del Sistema de Turnos (POS). Agrupa la pantalla, los turnos del día, el ciclo de
'  vida de atención y el panel del operador.
'  Permisos: turConsultar/turOperar para consultar; turOperar para operar; turConfigurar para catálogos.
Public Module TurnosEndpoints
    ''' <summary>
    ''' Shared response wrapper: the work is passed as a delegate so that it runs inside the Try,
    ''' and errors raised by TurnosPos reach the client as 400 rather than escaping the handler.
    ''' </summary>
    Private Function Cuerpo(f As Func(Of Object)) As IResult
        Try
            ' Whatever the delegate returns, including Nothing or an anonymous object, becomes the
            ' 200 body.
            Return Results.Ok(f())
        Catch ex As Exception
            ' Every exception type is handled the same way, so bad input and other failures get
            ' the same status, and the client sees only the Message inside ErrorResponseDTO.
            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
        End Try
    End Function

    ''' <summary>
    ''' Simple Integer, Long and String parameters bind from the route or query string, and DTO
    ''' parameters bind from the JSON body. Under minimal-API binding, a missing or non-numeric
    ''' sucursalId is rejected by the framework before the lambda runs.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        ' Pantalla por sucursal.
        app.MapGet("/api/turnos/pantalla", Function(sucursalId As Integer) As IResult
                                               ' If evaluates Cuerpo only when Denegado returns
                                               ' Nothing; a non-Nothing value from Denegado is sent
                                               ' back unchanged as the response.
                                               Return If(PermisosApi.Denegado(New String() {"turConsultar", "turOperar"}),
                                                   Cuerpo(Function() TurnosPos.Pantalla(sucursalId)))
                                           End Function)
        ' Turnos del día de una sucursal (para el operador).
        app.MapGet("/api/turnos/dia", Function(sucursalId As Integer, estado As String) As IResult
                                          ' estado is passed through exactly as received,
                                          ' including Nothing when the query omits it;
                                          ' TurnosDelDia decides what it means.
                                          Return If(PermisosApi.Denegado(New String() {"turConsultar", "turOperar"}),
                                              Cuerpo(Function() TurnosPos.TurnosDelDia(sucursalId, estado)))
                                      End Function)
        ' Dispensador de ficha.
        app.MapPost("/api/turnos/sacar", Function(req As TurnoSacarRequestDTO) As IResult
                                             ' Dispensing requires turOperar, unlike the two reads
                                             ' above, which also admit turConsultar.
                                             Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                 Cuerpo(Function() TurnosPos.SacarTurno(req.SucursalId, req.ServicioId, req.Prefijo, req.Origen, req.Nota)))
                                         End Function)
        ' Panel del operador: transiciones del turno.
        app.MapPost("/api/turnos/llamar-siguiente", Function(puestoId As Integer) As IResult
                                                        ' puestoId is read from the query string, not from a
                                                        ' body, even though this route is a POST.
                                                        Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                            Cuerpo(Function() TurnosPos.LlamarSiguiente(puestoId)))
                                                    End Function)
        app.MapPost("/api/turnos/asignar", Function(req As TurnoAsignarRequestDTO) As IResult
                                               ' Both ids come from the JSON body here, whereas the
                                               ' per-turn routes below take the turn id from the
                                               ' path.
                                               Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                   Cuerpo(Function() TurnosPos.AsignarAPuesto(req.TurnoId, req.PuestoId)))
                                           End Function)
        app.MapPost("/api/turnos/{id:long}/rellamar", Function(id As Long) As IResult
                                                          ' The {id:long} constraint means a non-numeric id
                                                          ' never matches this route, so the handler only ever
                                                          ' receives a valid Long.
                                                          Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                              Cuerpo(Function() TurnosPos.Rellamar(id)))
                                                      End Function)
        app.MapPost("/api/turnos/{id:long}/iniciar", Function(id As Long) As IResult
                                                         Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                             Cuerpo(Function() TurnosPos.Iniciar(id)))
                                                     End Function)
        app.MapPost("/api/turnos/{id:long}/terminar", Function(id As Long) As IResult
                                                          Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                              Cuerpo(Function() TurnosPos.Terminar(id)))
                                                      End Function)
        app.MapPost("/api/turnos/{id:long}/ausente", Function(id As Long) As IResult
                                                         Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                             Cuerpo(Function() TurnosPos.MarcarAusente(id)))
                                                     End Function)
        app.MapPost("/api/turnos/{id:long}/cancelar", Function(id As Long, motivo As String) As IResult
                                                          ' motivo is an optional query-string value; when it
                                                          ' is absent, Nothing reaches Cancelar as is.
                                                          Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                              Cuerpo(Function() TurnosPos.Cancelar(id, motivo)))
                                                      End Function)
        ' "Listo": marca el turno como listo.
        app.MapPost("/api/turnos/{id:long}/listo", Function(id As Long) As IResult
                                                       ' Like the other per-turn transitions, any rule
                                                       ' about which state the turn must be in is enforced
                                                       ' inside TurnosPos, and a violation surfaces as 400
                                                       ' through Cuerpo.
                                                       Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                           Cuerpo(Function() TurnosPos.Listo(id)))
                                                   End Function)
        ' Reactivar un turno cancelado.
        app.MapPost("/api/turnos/{id:long}/reactivar", Function(id As Long) As IResult
                                                           ' Reactivation also needs only turOperar, the same
                                                           ' permission required to cancel.
                                                           Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                               Cuerpo(Function() TurnosPos.Reactivar(id)))
                                                       End Function)
        ' Bulk "descartar pendientes": cancela en masa los turnos en estados `estados` del día y
        ' sucursal (filtro opcional por antigüedad `minutos`). Devuelve cuántos se descartaron.
        app.MapPost("/api/turnos/descartar-pendientes", Function(sucursalId As Integer, estados As String, minutos As Integer?, motivo As String) As IResult
                                                            ' minutos is nullable so the query may omit it, and
                                                            ' GetValueOrDefault then passes 0. For example, with
                                                            ' no minutos the call is DescartarPendientes(id,
                                                            ' estados, 0, motivo), while minutos=30 passes 30.
                                                            ' The count is wrapped as { Descartados = n }, so
                                                            ' the body is an object rather than a bare number.
                                                            Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                                Cuerpo(Function() New With {.Descartados = TurnosPos.DescartarPendientes(sucursalId, estados, minutos.GetValueOrDefault(), motivo)}))
                                                        End Function)
        ' Botón físico: dispensa un turno para la sucursal y el código del botón pulsado.
        app.MapPost("/api/turnos/boton", Function(req As TurnoBotonRequestDTO) As IResult
                                             ' The button code arrives in the body, and
                                             ' TurnosPos.PulsarBoton decides which service it
                                             ' resolves to.
                                             Return If(PermisosApi.Denegado(New String() {"turOperar"}),
                                                 Cuerpo(Function() TurnosPos.PulsarBoton(req.SucursalId, req.Codigo)))
                                         End Function)
        ' Activa/desactiva el sistema de turnos de una sucursal + impresión de ticket.
        ' Devuelve la pantalla actualizada.
        app.MapPost("/api/turnos/configurar", Function(req As TurnoConfigRequestDTO) As IResult
                                                  ' Configuration admits only turConfigurar, so a
                                                  ' caller holding only turOperar gets Denegado's
                                                  ' result.
                                                  Return If(PermisosApi.Denegado(New String() {"turConfigurar"}),
                                                      Cuerpo(Function()
                                                                 ' This runs first so the Pantalla read that follows
                                                                 ' reflects the new settings; if it throws, Pantalla
                                                                 ' is skipped and the client gets 400.
                                                                 TurnosPos.ConfigurarSucursal(req.SucursalId, req.Activo, req.ImprimeTicket, req.UnSoloActivoPorPuesto)
                                                                 ' The returned screen is the response value, so the
                                                                 ' client does not need a separate GET /pantalla
                                                                 ' after configuring.
                                                                 Return TurnosPos.Pantalla(req.SucursalId)
                                                             End Function))
                                              End Function)
        ' Catálogos (servicios/puestos/botones). Lectura de servicios y puestos:
        ' turConsultar/turOperar/turConfigurar; botones y escritura: turConfigurar.
        app.MapGet("/api/turnos/servicios", Function(sucursalId As Integer) As IResult
                                                ' Reading services admits all three permission
                                                ' names, unlike writing them.
                                                Return If(PermisosApi.Denegado(New String() {"turConsultar", "turOperar", "turConfigurar"}),
                                                    Cuerpo(Function() TurnosPos.Servicios(sucursalId)))
                                            End Function)
        app.MapPost("/api/turnos/servicios", Function(req As TurnoServicioDTO) As IResult
                                                 ' The saved id is wrapped in
                                                 ' GuardarCatalogoSimpleResponseDTO; GuardarServicio
                                                 ' decides whether the request creates or updates a
                                                 ' record.
                                                 Return If(PermisosApi.Denegado(New String() {"turConfigurar"}),
                                                     Cuerpo(Function() New GuardarCatalogoSimpleResponseDTO With {.Id = TurnosPos.GuardarServicio(req)}))
                                             End Function)
        app.MapGet("/api/turnos/puestos", Function(sucursalId As Integer) As IResult
                                              ' Reading puestos uses the same three-permission
                                              ' list as reading services.
                                              Return If(PermisosApi.Denegado(New String() {"turConsultar", "turOperar", "turConfigurar"}),
                                                  Cuerpo(Function() TurnosPos.Puestos(sucursalId)))
                                          End Function)
        app.MapPost("/api/turnos/puestos", Function(req As TurnoPuestoDTO) As IResult
                                               ' Saving a puesto returns its id in the same wrapper
                                               ' as saving a service.
                                               Return If(PermisosApi.Denegado(New String() {"turConfigurar"}),
                                                   Cuerpo(Function() New GuardarCatalogoSimpleResponseDTO With {.Id = TurnosPos.GuardarPuesto(req)}))
                                           End Function)
        app.MapGet("/api/turnos/botones", Function(sucursalId As Integer) As IResult
                                              ' Listing buttons admits only turConfigurar, which
                                              ' is stricter than the service and puesto reads.
                                              Return If(PermisosApi.Denegado(New String() {"turConfigurar"}),
                                                  Cuerpo(Function() TurnosPos.Botones(sucursalId)))
                                          End Function)
        app.MapPost("/api/turnos/botones", Function(req As TurnoBotonDTO) As IResult
                                               ' Saving a button uses the same Id wrapping as the
                                               ' service and puesto saves.
                                               Return If(PermisosApi.Denegado(New String() {"turConfigurar"}),
                                                   Cuerpo(Function() New GuardarCatalogoSimpleResponseDTO With {.Id = TurnosPos.GuardarBoton(req)}))
                                           End Function)
    End Sub
End Module
End Namespace
