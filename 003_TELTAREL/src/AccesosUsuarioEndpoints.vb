Option Strict On
Option Explicit On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

Public Module AccesosUsuarioEndpoints

    ''' <summary>
    ''' Registra los endpoints REST de accesos por usuario bajo
    ''' <c>/api/usuario/accesos</c>.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' -------- GET /api/usuario/accesos --------
        ' Devuelve la lista de accesos del usuario de la sesion actual.
        app.MapGet("/api/usuario/accesos",
            Function() As IResult

                If Sesion.UsuarioActualID = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {
                        .Mensaje = "Sesion invalida: no hay usuario."
                    })
                End If

                Try
                    Dim items = AccesosUsuarioPos.Obtener(Sesion.UsuarioActualID)
                    Return Results.Ok(items)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {
                        .Mensaje = ex.Message
                    })
                End Try
            End Function)

        ' -------- POST /api/usuario/accesos --------
        ' Recibe los accesos que envia el cliente y los guarda para el
        ' usuario de la sesion actual.
        app.MapPost("/api/usuario/accesos",
            Function(req As AccesosUsuarioDTO) As IResult

                If Sesion.UsuarioActualID = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {
                        .Mensaje = "Sesion invalida: no hay usuario."
                    })
                End If

                Try
                    AccesosUsuarioPos.Guardar(Sesion.UsuarioActualID, req)
                    Return Results.Ok(req)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {
                        .Mensaje = ex.Message
                    })
                End Try
            End Function)

    End Sub

End Module

End Namespace
