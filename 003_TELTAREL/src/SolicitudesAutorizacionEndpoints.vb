' Exposes an HTTP workflow for supervisor authorization requests. A user creates a request,
' supervisors long-poll for pending ones, and they approve it (receiving a generated key) or
' reject it. The requester checks its state and finally consumes the resolution. Every handler
' delegates to SolicitudesAutorizacionPos and takes the caller from the shared Sesion state,
' treating a user ID of 0 as no valid session. Only the local helper queries the database
' directly, to check ownership before consuming.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports System.Threading.RateLimiting

Namespace TELTAREL
Public Module SolicitudesAutorizacionEndpoints

    ' ══ Mapeo de rutas ══

    Public Sub Mapear(app As WebApplication)
        app.MapPost("/api/solicitudes-autorizacion/crear",
            Function(req As CrearSolicitudRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                ' Any exception from creation, not only validation failures, becomes a 400
                ' carrying its message.
                Try
                    Dim solicitudId As Long = SolicitudesAutorizacionPos.CrearSolicitud(
                        Sesion.UsuarioActualID, req.SucursalId, req.TipoOperacionCodigo,
                        req.Motivo, req.Entidad, req.EntidadId, req.ValorOriginal, req.ValorNuevo, req.Detalle)
                    Return Results.Ok(New IdResponseDTO With {.Id = CInt(solicitudId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/solicitudes-autorizacion/{id}/estado",
            Function(id As Long) As IResult
                Dim estado As SolicitudEstadoDTO = SolicitudesAutorizacionPos.ObtenerEstadoSolicitud(id)
                ' A Nothing state from the lookup means the ID is unknown, so the handler answers
                ' 404.
                If estado Is Nothing Then Return Results.NotFound()
                Return Results.Ok(estado)
            End Function)

        app.MapGet("/api/solicitudes-autorizacion/esperar",
            Async Function(gen As Long?, ctx As HttpContext) As Task(Of IResult)
                If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                Dim usuarioId As Integer = Sesion.UsuarioActualID
                ' Callers without the supervisor permission get the current generation and an
                ' empty list at once, without waiting.
                If Not Sesion.TienePermiso("autorizaSupervisor") Then
                    Return Results.Ok(New EsperaSolicitudesDTO With {.Generacion = SolicitudesAutorizacionPos.Generacion, .Pendientes = New List(Of SolicitudPendienteDTO)()})
                End If
                ' Waits for a change relative to the generation the client sent (a missing gen
                ' counts as 0) or until the 25000 limit. RequestAborted cancels the wait if the
                ' client disconnects. The client should send the returned Generacion on its next
                ' call.
                Dim nuevaGen As Long = Await SolicitudesAutorizacionPos.EsperarCambio(gen.GetValueOrDefault(), 25000, ctx.RequestAborted)
                ' Pending requests are read only after the wait ends and are filtered to those
                ' this user may see.
                Return Results.Ok(New EsperaSolicitudesDTO With {
                    .Generacion = nuevaGen,
                    .Pendientes = SolicitudesAutorizacionPos.ObtenerSolicitudesPendientesVisibles(usuarioId)})
            End Function)

        app.MapGet("/api/solicitudes-autorizacion/pendientes",
            Function() As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                Return Results.Ok(SolicitudesAutorizacionPos.ObtenerSolicitudesPendientesVisibles(Sesion.UsuarioActualID))
            End Function)

        app.MapPost("/api/solicitudes-autorizacion/{id}/aprobar",
            Function(id As Long) As IResult
                ' Denegado gives a ready error result when the permission is missing and Nothing
                ' when it is granted.
                Dim deny As IResult = PermisosApi.Denegado("autorizaSupervisor")
                If deny IsNot Nothing Then Return deny
                Try
                    Dim clave As String = SolicitudesAutorizacionPos.AprobarSolicitud(id, Sesion.UsuarioActualID)
                    Return Results.Ok(New ClaveGeneradaDTO With {.Clave = clave})
                Catch ex As InvalidOperationException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/solicitudes-autorizacion/{id}/rechazar",
            Function(id As Long, req As RechazarSolicitudRequestDTO) As IResult
                Dim deny As IResult = PermisosApi.Denegado("autorizaSupervisor")
                If deny IsNot Nothing Then Return deny
                Try
                    ' The null-conditional passes Nothing as the reason when no body was bound.
                    SolicitudesAutorizacionPos.RechazarSolicitud(id, Sesion.UsuarioActualID, req?.MotivoRechazo)
                    Return Results.Ok()
                Catch ex As InvalidOperationException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Throttled by the "auth" rate-limiting policy.
        app.MapPost("/api/solicitudes-autorizacion/{id}/consumir",
            Function(id As Long) As IResult
                ' Solo el solicitante puede consumir la resolución
                If Sesion.UsuarioActualID = 0 OrElse SolicitanteDe(id) <> Sesion.UsuarioActualID Then
                    Return Results.Ok(New ConsumoSolicitudDTO With {.Valor = False})
                End If
                Return Results.Ok(SolicitudesAutorizacionPos.ConsumirSolicitud(id))
            End Function).RequireRateLimiting("auth")
    End Sub

    ' ══ Helper local ══

    Private Function SolicitanteDe(id As Long) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd = New Npgsql.NpgsqlCommand("SELECT usuario_solicito_id FROM sis_solicitudes_autorizacion WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim r = cmd.ExecuteScalar()
                ' ExecuteScalar yields Nothing when no row matches and DBNull when the column is
                ' null; both map to 0.
                Return If(r Is Nothing OrElse IsDBNull(r), 0, Convert.ToInt32(r))
            End Using
        End Using
    End Function

End Module
End Namespace
