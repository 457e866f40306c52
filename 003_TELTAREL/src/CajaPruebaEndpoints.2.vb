' Maps two session-only endpoints for preparing a test register: a GET that lists the registers
' for the current user and a POST that prepares the chosen one. Both first reject a request with
' no session user as 401, then delegate to CajaPruebaPos and turn any exception into an error
' body.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module CajaPruebaEndpoints
    Public Sub Mapear(app As WebApplication)

        ' Cajas del negocio para preparar la prueba (solo sesion)
        app.MapGet("/api/caja-prueba/cajas",
            Function() As IResult
                ' A zero UsuarioActualID means nobody is logged in, so this returns 401 before
                ' CajaPruebaPos is called.
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Try
                    Return Results.Ok(CajaPruebaPos.Cajas(Sesion.UsuarioActualID))
                Catch ex As Exception
                    ' Any failure while listing becomes a 403, while the POST below reports
                    ' failures as 400.
                    Return Results.Json(New ErrorResponseDTO() With {.Mensaje = ex.Message}, statusCode:=403)
                End Try
            End Function)

        ' Prepara la caja elegida para la prueba y devuelve su lista.
        app.MapPost("/api/caja-prueba/preparar",
            Function(req As PrepararCajaPruebaRequestDTO) As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                ' A missing body or a CajaId of zero or less is rejected with 400 before
                ' req.UsuarioId is read.
                If req Is Nothing OrElse req.CajaId <= 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Elige la caja."})
                End If
                ' A non-Nothing result means the body's UsuarioId was refused, and it is returned
                ' as the response.
                Dim deny = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If deny IsNot Nothing Then Return deny

                Try
                    ' Preparar receives req.UsuarioId, not the session id, and only after that id
                    ' passed the check above.
                    Return Results.Ok(CajaPruebaPos.Preparar(req.CajaId, req.UsuarioId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
