' Registers HTTP endpoints to read the recurring-payment catalog, save a payment, get a day's
' agenda and mark an entry on it. Each handler first asks PermisosApi.Denegado about one or two
' treasury permissions and returns that result when it is not Nothing. The two write routes also
' call UsuarioNoCoincide with the body's UsuarioId. Marking returns the refreshed agenda, so the
' client needs no second request.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module PagosProgramadosEndpoints

    ' Pagos programados: guarda los pagos recurrentes y da la agenda del dia
    ' al POS.

    Public Sub Mapear(ByVal app As WebApplication)
        app.MapGet("/api/pagos-programados",
            Function(sucursalId As Integer?)
                Dim permiso = PermisosApi.Denegado({"tesPagosProgramados", "tesPagosDelDia"})
                If permiso IsNot Nothing Then Return permiso
                ' A missing sucursalId becomes 0. Unlike the other handlers, an exception thrown
                ' here is not turned into a 400.
                Return Results.Ok(PagosProgramadosPos.Catalogo(sucursalId.GetValueOrDefault))
            End Function)

        app.MapPost("/api/pagos-programados/guardar",
            Function(req As PagoProgramadoDTO)
                Dim permiso = PermisosApi.Denegado({"tesPagosProgramados"})
                If permiso IsNot Nothing Then Return permiso
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    ' The ID returned by Guardar is wrapped in IdResponseDTO.
                    Return Results.Ok(New IdResponseDTO With {.Id = PagosProgramadosPos.Guardar(req)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/pagos-programados/dia",
            Function(fecha As DateTime?, sucursalId As Integer?, descartados As Boolean?)
                Dim permiso = PermisosApi.Denegado({"tesPagosDelDia"})
                If permiso IsNot Nothing Then Return permiso
                Try
                    ' Missing values fall back as follows: fecha becomes Date.Today, sucursalId
                    ' becomes 0 and descartados becomes False. The third argument is always True.
                    ' For example, a request with no query string asks for today, branch 0 and no
                    ' discarded entries.
                    Return Results.Ok(PagosProgramadosPos.DelDia(
                        If(fecha IsNot Nothing, fecha.GetValueOrDefault, Date.Today),
                        sucursalId.GetValueOrDefault, True, descartados.GetValueOrDefault))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/pagos-programados/dia/marcar",
            Function(req As MarcarPagoDiaRequestDTO)
                Dim permiso = PermisosApi.Denegado({"tesPagosDelDia"})
                If permiso IsNot Nothing Then Return permiso
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    PagosProgramadosPos.Marcar(req)
                    ' The agenda is reloaded for the marked date with the same values a default
                    ' query uses (branch 0, True, no discarded entries). Because of this, the
                    ' client sees its change straight away.
                    Return Results.Ok(PagosProgramadosPos.DelDia(req.Fecha, 0, True, False))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
