' Maps two endpoints under /api/caja-prueba: a GET that lists cajas for the session user and a
' POST that prepares one caja for a given user. Both answer 401 while Sesion.UsuarioActualID is 0.
' Errors from CajaPruebaPos become a JSON ErrorResponseDTO, with status 403 for the listing and
' 400 for the preparation.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module CajaPruebaEndpoints
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/caja-prueba/cajas",
            Function() As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Try : Return Results.Ok(CajaPruebaPos.Cajas(Sesion.UsuarioActualID))
                Catch ex As Exception : Return Results.Json(New ErrorResponseDTO With {.Mensaje = ex.Message}, statusCode:=403)
                End Try
            End Function)

        app.MapPost("/api/caja-prueba/preparar",
            Function(req As PrepararCajaPruebaRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                If req Is Nothing OrElse req.CajaId <= 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Elige la caja."})
                ' Preparar receives req.UsuarioId, not the session id, so this check must run
                ' before it; any non-Nothing result is returned as the response.
                Dim rechazo = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If rechazo IsNot Nothing Then Return rechazo
                Try : Return Results.Ok(CajaPruebaPos.Preparar(req.CajaId, req.UsuarioId))
                Catch ex As Exception : Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
