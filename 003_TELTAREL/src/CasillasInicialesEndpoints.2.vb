Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module CasillasInicialesEndpoints
    Public Sub Mapear(app As WebApplication)

        'Listado para la pantalla de configuracion: requiere el permiso de sistema
        app.MapGet("/api/sistema/casillas-iniciales",
            Function() As IResult
                ' Here Denegado is the check itself: a non-Nothing result means the permission is
                ' missing, and it is returned as is.
                Dim deny = PermisosApi.Denegado("sisCasillasIniciales")
                If deny IsNot Nothing Then Return deny
                Try
                    Return Results.Ok(CasillasInicialesPos.Listar())
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Lectura de las decisiones (resueltas a booleano) para el cierre: cualquier usuario logueado
        app.MapGet("/api/sistema/casillas-iniciales/valores",
            Function() As IResult
                ' An id of 0 means there is no session. This call needs no permission, so it
                ' answers 401 rather than a denial.
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Try
                    Return Results.Ok(CasillasInicialesPos.ValoresDecididos())
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Guarda una casilla con el UsuarioActualID de sesion (NO se manda un UsuarioId del body)
        app.MapPost("/api/sistema/casillas-iniciales",
            Function(req As GuardarCasillaInicialDTO) As IResult
                Dim deny = PermisosApi.Denegado("sisCasillasIniciales")
                If deny IsNot Nothing Then Return deny
                Try
                    ' No UsuarioId field is read, so the body cannot change who is recorded.
                    CasillasInicialesPos.Guardar(req, Sesion.UsuarioActualID)
                    Return Results.Ok(New ResultadoSimpleDTO() With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
