' Registers two minimal-API handlers on one route: GET reads and POST saves the access settings of
' the current session user through AccesosUsuarioPos. Both handlers take the user ID from the
' shared Sesion value, never from the request. Mapear must run during startup, before the app
' begins serving, for the routes to exist. Any exception from the store becomes a 400 that carries
' its message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Module AccesosUsuarioEndpoints
    Sub Mapear(app As WebApplication)

        app.MapGet("/api/usuario/accesos", Function() As IResult
                                               ' UsuarioActualID zero means no session user. It is
                                               ' answered with 400, not 401.
                                               If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
                                               Try
                                                   ' The result of Obtener is serialized as the
                                                   ' response body.
                                                   Return Results.Ok(AccesosUsuarioPos.Obtener(Sesion.UsuarioActualID))
                                               Catch ex As Exception
                                                   ' Any failure's message goes to the client as a 400.
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        app.MapPost("/api/usuario/accesos", Function(req As AccesosUsuarioDTO) As IResult
                                                ' This is the same guard as in GET, so a save never
                                                ' runs with user ID zero.
                                                If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: no hay usuario."})
                                                Try
                                                    ' The save is keyed by the session's user ID,
                                                    ' whatever the body holds.
                                                    AccesosUsuarioPos.Guardar(Sesion.UsuarioActualID, req)
                                                    ' Echoes the body as received, not as reread after
                                                    ' saving.
                                                    Return Results.Ok(req)
                                                Catch ex As Exception
                                                    ' A failed save and bad input both return 400, so
                                                    ' the status alone does not tell them apart.
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

    End Sub
End Module
End Namespace
